''' <summary>テストで共有する道具：例題のフォルダ、開始フォームからの計算、例題の計算結果、ダイアログへの応答</summary>
Public Module TestSupport
    ''' <summary>
    ''' Four ".." steps up from the test output folder, resolved to an absolute path.
    ''' </summary>
    Public ReadOnly Examples As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../examples"))

    '20節点要素の局所節点1～20の自然座標（ξ,η,ζ）
    Public ReadOnly LocalCoord(,) As Integer = {
        {-1, -1, -1}, {1, -1, -1}, {1, 1, -1}, {-1, 1, -1}, {-1, -1, 1}, {1, -1, 1}, {1, 1, 1}, {-1, 1, 1},
        {0, -1, -1}, {1, 0, -1}, {0, 1, -1}, {-1, 0, -1}, {0, -1, 1}, {1, 0, 1}, {0, 1, 1}, {-1, 0, 1},
        {-1, -1, 0}, {1, -1, 0}, {1, 1, 0}, {-1, 1, 0}}

    ''' <summary>
    ''' 開始フォームで入力データファイル f を解法 solver（0:CG 1:ICCG 2:スカイライン）で計算し（KindBatch 1）、
    ''' 終了の印 Kfinish を返す。計算フォームは Load の中で閉じるが Mono では OpenForms に残るので破棄する
    ''' </summary>
    Public Function RunMain(ByVal f As String, ByVal solver As Integer) As Integer
        ' KindBatch is set and Kfinish cleared before Show, so the returned value can only come
        ' from this run.
        Dim m As New FEM3VRMain
        KindBatch = 1 : Kfinish = 0
        m.Show()
        m.TextBox1.Text = f
        m.ComboBox1.SelectedIndex = solver
        m.Button2.PerformClick()
        m.Close()
        ' ToList copies the forms first, because disposing them while enumerating OpenForms itself
        ' would change the collection.
        For Each c As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) TypeOf x Is FEM3VRCal3 Or TypeOf x Is FEM3VRCal4).ToList()
            c.Dispose()
        Next
        Return Kfinish
    End Function
End Module

''' <summary>
''' The name must match the Collection attribute on the test classes; xUnit then creates one
''' ExampleResults for all of them and disposes it after the last test.
''' </summary>
<CollectionDefinition("例題の計算結果")>
Public Class ExampleCollection
    Implements ICollectionFixture(Of ExampleResults)
End Class

''' <summary>
''' テストで共有する例題の計算結果：例題の入力データを一時フォルダへ写し、主フォームから計算して .rep を作る。
''' beam-time11 は beam-time の出力時間間隔の倍率を 11 にしたもの（60 ステップが 11 で割り切れない）
''' </summary>
Public Class ExampleResults
    Implements IDisposable
    ''' <summary>
    ''' The process id in the name keeps test runs in separate processes from sharing or deleting
    ''' each other's folder.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "FEM3VRTests" & Diagnostics.Process.GetCurrentProcess().Id)
    Public ReadOnly Names As String() = {"beam-time", "beam-time11", "beam-freq"}

    Public Sub New()
        Directory.CreateDirectory(Dir)
        ' beam-struct is copied next to the others but is not computed, because it is not in
        ' Names.
        For Each f In {"beam-struct", "beam-time", "beam-freq"}
            File.Copy(Path.Combine(Examples, f & ".dat"), Dat(f), True)
        Next
        ' If the replaced text is absent, beam-time11.dat is an exact copy of beam-time.dat.
        File.WriteAllText(Dat("beam-time11"), File.ReadAllText(Dat("beam-time")).Replace("出力時間間隔の倍率,2", "出力時間間隔の倍率,11"))
        For Each n In Names
            ' Any finish value other than 1 throws here, which fails every test in the collection.
            If RunMain(Dat(n), 2) <> 1 Then Throw New Exception(n & " の計算が終わりません")
        Next
    End Sub

    ''' <summary>
    ''' Only builds the path; nothing checks that the file exists.
    ''' </summary>
    Public Function Dat(n As String) As String
        Return Path.Combine(Dir, n & ".dat")
    End Function

    Public Function Rep(n As String) As String
        Return Path.Combine(Dir, n & ".rep")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the graph files, rounded copies and images that the
        ' tests wrote into the folder.
        Directory.Delete(Dir, True)
    End Sub
End Class

''' <summary>
''' メッセージボックスとファイルダイアログにタイマーで答える（Mono ではどちらもフォーム）。
''' メッセージは「見出し|本文」で Messages へ。ファイルダイアログにはファイル名 FileName を入れて開く・保存を押す
''' </summary>
Public Class Answerer
    Implements IDisposable
    ''' <summary>
    ''' Entries are "title|text" in the order the boxes appeared.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Read at each tick, so a test can change it between dialogs while the same Answerer is alive.
    ''' </summary>
    Public FileName As String = ""
    ''' <summary>
    ''' Stops a dialog that is still visible from being answered twice. It is removed on
    ''' VisibleChanged, so a form that is shown again is answered again.
    ''' </summary>
    Private ReadOnly Done As New HashSet(Of Form)
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread, including inside modal loops, so it can reach
    ''' boxes shown by a blocking click.
    ''' </summary>
    Private WithEvents Tm As New Timer With {.Interval = 30}

    Public Sub New()
        Tm.Start()
    End Sub

    Private Sub Tm_Tick(sender As Object, e As EventArgs) Handles Tm.Tick
        Dim f As Form = Nothing
        For Each o As Form In Application.OpenForms
            ' Matches by type name only and keeps the last such form in OpenForms; one form is
            ' answered per tick.
            If o.Visible AndAlso Not Done.Contains(o) AndAlso (o.GetType().Name = "MessageBoxForm" OrElse o.GetType().Name = "DialogForm") Then f = o
        Next
        If f Is Nothing Then Exit Sub
        Done.Add(f)
        AddHandler f.VisibleChanged, Sub() Done.Remove(f)
        If f.GetType().Name = "MessageBoxForm" Then
            ' The body text is read by reflection from the private field msgbox_text, because the
            ' form's Text holds only the title.
            Messages.Add(f.Text & "|" & CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
            For Each b As Control In f.Controls
                ' The click is posted with BeginInvoke so it runs after the tick returns. Yes is
                ' pressed when present, so yes/no questions are answered yes.
                If b.Text.Replace("&", "") = "Yes" Or b.Text.Replace("&", "") = "OK" Then f.BeginInvoke(New Action(AddressOf CType(b, Button).PerformClick))
            Next
        Else
            For Each b As Control In f.Controls
                ' The editable combo box receives the file name before Open or Save is pressed.
                If TypeOf b Is ComboBox AndAlso CType(b, ComboBox).DropDownStyle = ComboBoxStyle.DropDown Then b.Text = FileName
            Next
            For Each b As Control In f.Controls
                If b.Text = "Open" Or b.Text = "Save" Then f.BeginInvoke(New Action(AddressOf CType(b, Button).PerformClick))
            Next
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping before disposing means no tick answers anything after the Using block ends.
        Tm.Stop()
        Tm.Dispose()
    End Sub
End Class
