' Stand-in for DevExpress WinForms (not available here): DevExpress.XtraTab as src/ calls it. An
' XtraTabControl is a TabControl; TabPages holds every page, and only those with PageVisible show.

Namespace DevExpress.XtraTab

    Public Class XtraTabPage
        Inherits TabPage
        Private f_bPageVisible As Boolean = True
        Friend Owner As XtraTabControl

        Public Property PageVisible As Boolean
            Get
                Return f_bPageVisible
            End Get
            Set(value As Boolean)
                f_bPageVisible = value
                If Owner IsNot Nothing Then Owner.ShowPages()
            End Set
        End Property
    End Class

    Public Class XtraTabPageCollection
        Inherits Collection(Of XtraTabPage)
        Private ReadOnly f_oOwner As XtraTabControl

        Friend Sub New(oOwner As XtraTabControl)
            f_oOwner = oOwner
        End Sub

        Public Sub AddRange(aPages As XtraTabPage())
            For Each oPage As XtraTabPage In aPages
                Add(oPage)
            Next
        End Sub

        Protected Overrides Sub InsertItem(iIndex As Integer, oPage As XtraTabPage)
            MyBase.InsertItem(iIndex, oPage)
            oPage.Owner = f_oOwner
            f_oOwner.ShowPages()
        End Sub

        Protected Overrides Sub RemoveItem(iIndex As Integer)
            Me(iIndex).Owner = Nothing
            MyBase.RemoveItem(iIndex)
            f_oOwner.ShowPages()
        End Sub

        Protected Overrides Sub ClearItems()
            For Each oPage As XtraTabPage In Me
                oPage.Owner = Nothing
            Next
            MyBase.ClearItems()
            f_oOwner.ShowPages()
        End Sub

        Protected Overrides Sub SetItem(iIndex As Integer, oPage As XtraTabPage)
            RemoveItem(iIndex)
            InsertItem(iIndex, oPage)
        End Sub
    End Class

    ''' <summary>
    ''' Unlike the DevExpress XtraTabControl, this stub derives from the WinForms TabControl, and a
    ''' page whose PageVisible is False is taken off the base TabPages entirely.
    ''' </summary>
    Public Class XtraTabControl
        Inherits TabControl
        Implements ISupportInitialize
        Private ReadOnly f_oPages As XtraTabPageCollection
        Private f_oSelected As XtraTabPage

        Public Sub New()
            f_oPages = New XtraTabPageCollection(Me)
        End Sub

        Public Shadows ReadOnly Property TabPages As XtraTabPageCollection
            Get
                Return f_oPages
            End Get
        End Property

        Public Property SelectedTabPage As XtraTabPage
            Get
                Return If(TryCast(SelectedTab, XtraTabPage), f_oSelected)
            End Get
            Set(value As XtraTabPage)
                f_oSelected = value
                If value IsNot Nothing AndAlso MyBase.TabPages.Contains(value) Then SelectedTab = value
            End Set
        End Property

        ' Puts the visible pages, in order, on the TabControl.
        Friend Sub ShowPages()
            Dim oWanted As List(Of XtraTabPage) = f_oPages.Where(Function(o) o.PageVisible).ToList()
            If MyBase.TabPages.Cast(Of TabPage).SequenceEqual(oWanted) Then Return
            Dim oSelected As XtraTabPage = SelectedTabPage
            SuspendLayout()
            MyBase.TabPages.Clear()
            MyBase.TabPages.AddRange(oWanted.ToArray())
            If oSelected IsNot Nothing AndAlso oWanted.Contains(oSelected) Then SelectedTab = oSelected
            ResumeLayout()
        End Sub

        ''' <summary>
        ''' BeginInit and EndInit are empty here, so nothing is deferred between them.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
