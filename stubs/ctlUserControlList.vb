' Stand-in for the outside C# control AccCsLib.ctlUserControlList: lays out its controls one after
' another in a scrolling list (top to bottom, or left to right) and raises OnControlSelected when
' one of them is clicked.
Namespace AccCsLib

    Public Class ctlUserControlList
        Inherits UserControl

        Public Enum eOrientation
            Horizontal
            Vertical
        End Enum

        Public Event OnControlSelected(ByVal C As Control)

        Public Property Orientation As eOrientation = eOrientation.Vertical
        ''' <summary>Vertical lists stretch each control to the list's width.</summary>
        Public Property AdaptControlWidth As Boolean
        ''' <summary>Horizontal lists stretch each control to the list's height.</summary>
        Public Property AdaptControlHeight As Boolean
        ''' <summary>Sorts the controls at each Rebuild when set.</summary>
        Public Property Comparer As IComparer(Of Control)

        Private ReadOnly m_loControls As New List(Of Control)
        Private m_oSelected As Control
        Private m_iUpdating As Integer = 0

        Public Sub New()
            AutoScroll = True
        End Sub

        Public Property CurrentSelected As Control
            Get
                Return m_oSelected
            End Get
            Set(value As Control)
                If m_oSelected IsNot Nothing Then m_oSelected.BackColor = BackColor
                m_oSelected = value
                If m_oSelected IsNot Nothing Then m_oSelected.BackColor = SystemColors.Highlight
            End Set
        End Property

        Public Sub Add(ByVal C As Control)
            m_loControls.Add(C)
            HookClicks(C, C)
            If m_iUpdating = 0 Then Rebuild()
        End Sub

        Public Sub BeginUpdate()
            m_iUpdating += 1
        End Sub

        Public Sub EndUpdate()
            If m_iUpdating > 0 Then m_iUpdating -= 1
            If m_iUpdating = 0 Then Rebuild()
        End Sub

        ''' <summary>Takes every control into this list again and lays them out in order.</summary>
        Public Sub Rebuild()
            If Comparer IsNot Nothing Then m_loControls.Sort(Comparer)
            SuspendLayout()
            Dim ptScroll As Point = AutoScrollPosition
            Dim iPos As Integer = 0
            ' Room for the scroll bar that the list will need, so a stretched control fits beside it.
            Dim iTotal As Integer = m_loControls.Sum(Function(C) If(Orientation = eOrientation.Vertical, C.Height, C.Width))
            Dim iWidth As Integer = ClientSize.Width - If(Orientation = eOrientation.Vertical AndAlso iTotal > ClientSize.Height AndAlso Not VerticalScroll.Visible, SystemInformation.VerticalScrollBarWidth, 0)
            Dim iHeight As Integer = ClientSize.Height - If(Orientation = eOrientation.Horizontal AndAlso iTotal > ClientSize.Width AndAlso Not HorizontalScroll.Visible, SystemInformation.HorizontalScrollBarHeight, 0)
            For Each C As Control In m_loControls
                If C.Parent IsNot Me Then Controls.Add(C)
                If Orientation = eOrientation.Vertical Then
                    C.Location = New Point(ptScroll.X, ptScroll.Y + iPos)
                    If AdaptControlWidth Then C.Width = iWidth
                    iPos += C.Height
                Else
                    C.Location = New Point(ptScroll.X + iPos, ptScroll.Y)
                    If AdaptControlHeight Then C.Height = iHeight
                    iPos += C.Width
                End If
            Next
            ResumeLayout()
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            If m_iUpdating = 0 AndAlso (AdaptControlWidth OrElse AdaptControlHeight) Then Rebuild()
        End Sub

        Private Sub HookClicks(ByVal C As Control, ByVal oItem As Control)
            AddHandler C.Click, Sub() SelectItem(oItem)
            For Each oChild As Control In C.Controls
                HookClicks(oChild, oItem)
            Next
        End Sub

        Private Sub SelectItem(ByVal oItem As Control)
            CurrentSelected = oItem
            RaiseEvent OnControlSelected(oItem)
        End Sub

    End Class

End Namespace
