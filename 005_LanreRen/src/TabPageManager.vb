''' <summary>
''' TabControl のタブページを元の並び順のまま表示・非表示にする
''' </summary>
Public Class TabPageManager
    Private ReadOnly _tabControl As TabControl
    ''' <summary>
    ''' _pages and _visible are parallel lists indexed by each page's position at construction time;
    ''' pages added to the control later are unknown here.
    ''' </summary>
    Private ReadOnly _pages As New List(Of TabPage)
    Private ReadOnly _visible As New List(Of Boolean)

    Public Sub New(ByVal tabControl As TabControl)
        _tabControl = tabControl
        For Each page As TabPage In tabControl.TabPages
            _pages.Add(page)
            _visible.Add(True)
        Next
    End Sub

    '元の並びで index 番目のページを表示（True）・非表示（False）にする
    Public Sub ChangeTabPageVisible(ByVal index As Integer, ByVal visible As Boolean)
        ' The early return stops a shown page from being inserted twice or a hidden one from being
        ' removed again.
        If _visible(index) = visible Then Return
        _visible(index) = visible
        Dim selected As TabPage = _tabControl.SelectedTab
        If visible Then
            Dim pos As Integer = 0
            ' The insert position is the number of visible pages before index: with pages 0–4 and
            ' pages 0 and 2 hidden, showing 3 counts only page 1, so it goes in at position 1.
            For i As Integer = 0 To index - 1
                If _visible(i) Then pos += 1
            Next
            _tabControl.TabPages.Insert(pos, _pages(index))
        Else
            _tabControl.TabPages.Remove(_pages(index))
        End If
        '変更前に選択していたページ（なくなったときは今選択中のページ）を選び直して表示する
        If selected Is Nothing OrElse Not _tabControl.TabPages.Contains(selected) Then selected = _tabControl.SelectedTab
        ' Clearing the index first means the assignment below always changes the selection, even
        ' when selected is already the current tab.
        _tabControl.SelectedIndex = -1
        _tabControl.SelectedTab = selected
    End Sub
End Class
