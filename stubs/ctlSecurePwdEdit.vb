' Stand-in for the outside library's password box (MideViaLib.ctlSecurePwdEdit): a text box that
' hides its characters and raises TextChange whenever its text changes.
Namespace MideViaLib

    Public Class ctlSecurePwdEdit
        Inherits UserControl

        Public Event TextChange(ByVal sender As Object, ByVal e As EventArgs)

        Private WithEvents m_tb As New TextBox With {.Dock = DockStyle.Fill}
        Private ReadOnly m_oToolTip As New ToolTip

        Public Sub New()
            Controls.Add(m_tb)
            Height = m_tb.PreferredHeight
        End Sub

        Public Property PasswordChar As Char
            Get
                Return m_tb.PasswordChar
            End Get
            Set(value As Char)
                m_tb.PasswordChar = value
            End Set
        End Property

        Public Property MaxLength As Integer
            Get
                Return m_tb.MaxLength
            End Get
            Set(value As Integer)
                ' 0 means no limit, as for a TextBox.
                m_tb.MaxLength = If(value > 0, value, Short.MaxValue)
            End Set
        End Property

        Public Property ToolTipText As String
            Get
                Return m_oToolTip.GetToolTip(m_tb)
            End Get
            Set(value As String)
                m_oToolTip.SetToolTip(m_tb, value)
            End Set
        End Property

        Public Overrides Property Text As String
            Get
                Return m_tb.Text
            End Get
            Set(value As String)
                m_tb.Text = value
            End Set
        End Property

        Private Sub m_tb_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_tb.TextChanged
            RaiseEvent TextChange(Me, e)
        End Sub

    End Class

End Namespace
