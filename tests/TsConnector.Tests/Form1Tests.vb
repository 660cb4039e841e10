Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.VisualBasic.ApplicationServices

Public Class Form1Tests
    Inherits FormTestBase

    <Fact>
    Sub StartShowsForm1WithFortyEmptyRows()
        Dim app As New Global.TsConnector.My.MyApplication()
        app.GetType().GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
        Dim main = Track(CType(GetType(WindowsFormsApplicationBase).GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app), Form))

        main.Show()

        Dim f = Assert.IsType(Of Form1)(main)
        ' Listed skips rows whose first cell is empty, so the 40 blank rows the grid keeps count
        ' as an empty list.
        Assert.Equal(40, f.DataGridView1.RowCount)
        Assert.Empty(Listed(f))
    End Sub

    <Fact>
    Sub DraggingARowDropsItOnTheRowUnderThePointer()
        Dim f = Open(Ts("a.ts"), Ts("b.ts"), Ts("c.ts"))
        Dim g = f.DataGridView1
        Dim from = g.GetCellDisplayRectangle(0, 0, False)
        ' DragEventArgs carries screen coordinates while MouseEventArgs carries client ones, so
        ' the drop point inside row 2's first cell is converted with PointToScreen.
        Dim target = g.PointToScreen(g.GetCellDisplayRectangle(0, 2, False).Location + New Size(5, 5))

        ' The press over row 0 comes first, as in a real drag, and the drop then names the row
        ' under the pointer.
        Raise(g, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, from.X + 5, from.Y + 5, 0))
        Raise(g, "OnDragDrop", New DragEventArgs(New DataObject(g.Rows(0)), 0, target.X, target.Y, DragDropEffects.Move, DragDropEffects.Move))
        ' Moving a onto row 2 shifts b and c up one place, giving b, c, a.
        Assert.Equal({"b.ts", "c.ts", "a.ts"}, Listed(f))

        ' Client Y = 5 lies in the column header band above row 0, so this drop lands on no row
        ' and the order must stay as it was.
        Dim header = g.PointToScreen(New Point(from.X + 5, 5))
        Raise(g, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, from.X + 5, from.Y + 5, 0))
        Raise(g, "OnDragDrop", New DragEventArgs(New DataObject(g.Rows(0)), 0, header.X, header.Y, DragDropEffects.Move, DragDropEffects.Move))
        Assert.Equal({"b.ts", "c.ts", "a.ts"}, Listed(f))
    End Sub

    <Fact>
    Sub FolderButtonListsTheFolderTsFilesAndCancelKeepsTheList()
        ' Only a.ts should be listed; b.tsv and c.txt sit in the same folder to show that other
        ' extensions are skipped, including one that merely starts with ts.
        Dim a = Ts("a.ts")
        Ts("b.tsv")
        Save("c.txt", {0})
        Dim f = Open()
        ' Set after Open because the form's start-up reads the saved folders into these fields, as
        ' ClosingSavesTheFoldersAndTheNextStartReadsThem shows.
        Module1.srcPath = dir

        WithDialogs(AddressOf f.Button1.PerformClick, Sub(d) ClickButton(d, "OK"))
        Assert.Equal({"a.ts"}, Listed(f))
        ' Column 1 holds the file's last-write time as a value, so it is compared as a DateTime
        ' rather than as text.
        Assert.Equal(File.GetLastWriteTime(a), f.DataGridView1(1, 0).Value)

        WithDialogs(AddressOf f.Button1.PerformClick, Sub(d) ClickButton(d, "Cancel"))
        Assert.Equal({"a.ts"}, Listed(f))
    End Sub

    <Fact>
    Sub FileButtonListsTheChosenTsFiles()
        ' An open-file dialog's name box takes several files as space-separated quoted paths;
        ' c.txt is chosen too, to show that non-.ts choices are dropped.
        Dim chosen = String.Join(" ", From p In {Ts("a.ts"), Ts("b.ts"), Save("c.txt", {0})} Select """" & p & """")
        Dim f = Open(Ts("old.ts"))

        WithDialogs(AddressOf f.Button2.PerformClick,
                    Sub(d)
                        ' "default.ts" is the name box's text when the dialog opens, which is how
                        ' Find locates it.
                        Find(Of ComboBox)(d, "default.ts").Text = chosen
                        ClickButton(d, "Open")
                    End Sub)

        ' Sorted because only which files are listed is checked here, not their order.
        Assert.Equal({"a.ts", "b.ts"}, Listed(f).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Sub FilesDroppedOnTheGridAreAppendedAndOnTheFormReplaceTheList()
        Dim f = Open(Ts("a.ts"))
        Dim onGrid = FileDrop(Ts("b.ts"), Save("x.txt", {0}))
        Raise(f.DataGridView1, "OnDragEnter", onGrid)
        ' DragEnter must offer Copy for file data, or a real drag would show no drop allowed.
        Assert.Equal(DragDropEffects.Copy, onGrid.Effect)
        Raise(f.DataGridView1, "OnDragDrop", onGrid)
        ' x.txt from the same drop is left out, and a grid drop appends after the existing a.ts.
        Assert.Equal({"a.ts", "b.ts"}, Listed(f))

        Dim onForm = FileDrop(Ts("c.ts"))
        Raise(f, "OnDragEnter", onForm)
        Assert.Equal(DragDropEffects.Copy, onForm.Effect)
        Raise(f, "OnDragDrop", onForm)
        ' A drop on the form itself replaces the list instead of appending.
        Assert.Equal({"c.ts"}, Listed(f))
    End Sub

    <Fact>
    Sub HeaderClickSortsNaturallyAndFlipsTheOrder()
        Dim f = Open(Ts("ep10.ts"), Ts("ep2.ts"), Ts("ep1.ts"))
        ' Column 0 with row -1 is the header cell of the first column.
        Dim click = New DataGridViewCellMouseEventArgs(0, -1, 5, 5, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))

        Raise(f.DataGridView1, "OnColumnHeaderMouseClick", click)
        ' Digit runs compare by value, 1 < 2 < 10, where plain text order would put ep10 before
        ' ep2.
        Assert.Equal({"ep1.ts", "ep2.ts", "ep10.ts"}, Listed(f))
        Assert.Equal("ep10.ts", Path.GetFileName(f.DataGridView1(0, 2).Value))
        ' Sorting moves only the filled rows and keeps the 40-row grid.
        Assert.Equal(40, f.DataGridView1.RowCount)

        ' A second click on the same header reverses the order.
        Raise(f.DataGridView1, "OnColumnHeaderMouseClick", click)
        Assert.Equal({"ep10.ts", "ep2.ts", "ep1.ts"}, Listed(f))
    End Sub

    <Fact>
    Sub ClearAllEmptiesTheListAndRestoresTheColumnWidths()
        Dim f = Open(Ts("a.ts"), Ts("b.ts"))
        f.DataGridView1.Columns(0).Width = 500
        f.DataGridView1.Columns(2).Width = 300

        f.Button3.PerformClick()

        Assert.Empty(Listed(f))
        Assert.Equal(40, f.DataGridView1.RowCount)
        ' Button3 puts all five column widths back to their defaults, undoing the widths set
        ' above.
        Assert.Equal({350, 110, 150, 82, 82}, From c As DataGridViewColumn In f.DataGridView1.Columns Select c.Width)
    End Sub

    <Fact>
    Sub ClearSelectedRemovesTheSelectedRowAndSortsTheRest()
        Dim f = Open(Ts("c.ts"), Ts("a.ts"), Ts("b.ts"))
        ' In the drop order c, a, b, row 1 holds a.ts; removing it leaves c, b, which are listed
        ' sorted as b, c.
        f.DataGridView1.Rows(1).Selected = True

        f.Button4.PerformClick()

        Assert.Equal({"b.ts", "c.ts"}, Listed(f))
        Assert.Equal(40, f.DataGridView1.RowCount)
    End Sub

    <Fact>
    Sub VersionBoxShowsTheVersion()
        Dim f = Open()
        Dim text = ""
        WithDialogs(AddressOf f.バージョン情報ToolStripMenuItem.PerformClick,
                    Sub(d)
                        text = MessageText(d)
                        ClickButton(d, "OK")
                    End Sub)
        Assert.Contains("Ver 2.1.3.3", text)
    End Sub

    <Fact>
    Sub ClosingSavesTheFoldersAndTheNextStartReadsThem()
        Dim f = Open()
        ' Values set before Close are saved; they are then overwritten so that the asserts after
        ' the next Open can pass only if start-up reads them back.
        Module1.srcPath = dir
        Module1.dstPath = Path.Combine(dir, "gone")
        f.Close()
        Module1.srcPath = ""
        Module1.dstPath = "x"

        Open()

        Assert.Equal(dir, Module1.srcPath)
        ' The output folder named "gone" never existed, and it comes back as an empty string while
        ' the existing input folder comes back unchanged.
        Assert.Equal("", Module1.dstPath)
    End Sub

    <Fact>
    Sub ASettingsFileHoldingAnotherTypeIsRefused()
        Using fs As New FileStream(config, FileMode.Create)
            ' The settings file holds a List(Of String) instead of a Settings object.
            Call New BinaryFormatter().Serialize(fs, New List(Of String) From {dir})
        End Using

        Dim thrown As Exception = Nothing
        ' The start-up exception surfaces through Application.ThreadException, the WinForms hook
        ' for exceptions thrown in UI-thread event handlers, so the test catches it there.
        Dim handler As Threading.ThreadExceptionEventHandler = Sub(s, e) thrown = e.Exception
        AddHandler Application.ThreadException, handler
        Try
            Open()
        Finally
            ' Removed in Finally so the handler cannot swallow exceptions in later tests.
            RemoveHandler Application.ThreadException, handler
        End Try
        Assert.IsType(Of SerializationException)(thrown)
    End Sub

    <Fact>
    Sub WideningAndHeighteningGrowTheGridAndMoveTheButtons()
        Dim f = Open()
        Dim grid = f.DataGridView1.Size
        Dim b1 = f.Button1.Location, b5 = f.Button5.Location

        f.Size = New Size(f.Width + 100, f.Height + 50)

        ' Button offsets are measured against the grid's own growth, not against the 100 and 50
        ' added to the form.
        Dim w = f.DataGridView1.Width - grid.Width, h = f.DataGridView1.Height - grid.Height
        Assert.True(w > 0 AndAlso h > 0)
        ' Button1 shifts right by the grid's growth but keeps its Y, while Button5 shifts both
        ' right and down.
        Assert.Equal(New Point(b1.X + w, b1.Y), f.Button1.Location)
        Assert.Equal(New Point(b5.X + w, b5.Y + h), f.Button5.Location)
    End Sub

    <Fact>
    Sub CustomComparerOrdersDigitRunsByValueColumnByColumn()
        Dim g As New DataGridView()
        g.Columns.Add("a", "a")
        g.Columns.Add("b", "b")
        g.Rows.Add("ep2", "x")
        g.Rows.Add("ep10", "a")
        g.Rows.Add("ep10", "b")
        g.Rows.Add("20261215210000.ts", "x")
        g.Rows.Add("20261215203000.ts", "x")
        Dim ascending As New CustomComparer(SortOrder.Ascending)

        ' ep2 sorts before ep10 because the digit runs compare as 2 < 10.
        Assert.True(ascending.Compare(g.Rows(0), g.Rows(1)) < 0)
        ' Equal first cells fall through to the second column, where "a" < "b".
        Assert.True(ascending.Compare(g.Rows(1), g.Rows(2)) < 0)
        Assert.Equal(0, ascending.Compare(g.Rows(2), g.Rows(2)))
        ' 20261215210000 is the larger number, so ascending gives a positive result.
        Assert.True(ascending.Compare(g.Rows(3), g.Rows(4)) > 0)
        ' Descending flips the sign of the same comparison.
        Assert.True(New CustomComparer(SortOrder.Descending).Compare(g.Rows(0), g.Rows(1)) > 0)
    End Sub

    <Fact>
    Sub JoinWritesThePacketsOfEveryRowBesideTheFirstFile()
        ' a.ts has 3 packets filled with 1 and b.ts has 2 filled with 2, so the joined a.000.ts is
        ' 5 × 188 = 940 bytes, a's bytes then b's.
        Dim a = Ts("a.ts", 3, 1), b = Ts("b.ts", 2, 2)
        Dim f = Open(a, b)

        f.Button5.PerformClick()

        Assert.Equal(File.ReadAllBytes(a).Concat(File.ReadAllBytes(b)), File.ReadAllBytes(Path.Combine(dir, "a.000.ts")))
        For row = 0 To 1
            Assert.Equal("PCR,PTS,DTS 接続完了 100%", f.DataGridView1(2, row).Value)
            ' Columns 3 and 4 of each joined row hold times in HH:mm:ss form.
            Assert.Matches("^\d\d:\d\d:\d\d$", CStr(f.DataGridView1(3, row).Value))
            Assert.Matches("^\d\d:\d\d:\d\d$", CStr(f.DataGridView1(4, row).Value))
        Next
    End Sub

    <Fact>
    Sub RelativeFileNamesAsOnTheCommandLineAreListedAndJoined()
        Ts("a.ts")
        Ts("b.ts")
        Dim f = Open()
        ' setFilesToDataGridView is private, so it is called by reflection with relative names
        ' while the current directory is dir, as names given on the command line would be.
        Dim add = GetType(Form1).GetMethod("setFilesToDataGridView", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim cwd = Environment.CurrentDirectory
        Environment.CurrentDirectory = dir
        Try
            ' Clears every row, including the blank ones, so the two invoked calls place the files
            ' themselves.
            f.DataGridView1.Rows.Clear()
            add.Invoke(f, {0, "a.ts"})
            add.Invoke(f, {1, "b.ts"})
        Finally
            ' Restored in Finally so later tests don't resolve relative paths against this test's
            ' folder.
            Environment.CurrentDirectory = cwd
        End Try

        f.Button5.PerformClick()

        ' The full path is stored, so the join still finds the files after the current directory
        ' is restored.
        Assert.Equal(Path.Combine(dir, "a.ts"), f.DataGridView1(0, 0).Value)
        ' Two files of 2 packets each give 4 × 188 bytes.
        Assert.Equal(4 * 188, New FileInfo(Path.Combine(dir, "a.000.ts")).Length)
    End Sub

    <Fact>
    Sub JoinWritesIntoTheOutputFolderWhenOneIsSet()
        Dim f = Open(Ts("a.ts"), Ts("b.ts"))
        Module1.dstPath = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName

        f.Button5.PerformClick()

        Assert.True(File.Exists(Path.Combine(dir, "out", "a.000.ts")))
        ' With dstPath set, nothing is written beside the input file.
        Assert.False(File.Exists(Path.Combine(dir, "a.000.ts")))
    End Sub

    <Fact>
    Sub JoinerErrorIsWrittenInRedIntoItsRow()
        ' bad.ts holds plain text, so it has no packets, while a.ts before it joins normally.
        Dim f = Open(Ts("a.ts"), Save("bad.ts", Text.Encoding.ASCII.GetBytes("no packets here")))

        f.Button5.PerformClick()

        Assert.Equal("PCR,PTS,DTS 接続完了 100%", f.DataGridView1(2, 0).Value)
        Assert.Contains("TSパケットがありません", CStr(f.DataGridView1(2, 1).Value))
        ' The error text goes into column 2 of the failing row, painted red.
        Assert.Equal(Color.Red, f.DataGridView1(2, 1).Style.ForeColor)
    End Sub

    <Fact>
    Sub JoinerErrorLongerThanThePipeBufferIsReadWhileTheJoinerRuns()
        Dim f = Open(Ts("a.ts"))
        ' The joiner names the input it cannot open, so its stderr outgrows the 64 KiB pipe buffer.
        f.DataGridView1(0, 1).Value = Path.Combine(dir, New String("録"c, 22000) & ".ts")
        Dim ticks = 0
        ' A Forms timer ticks on the UI thread, so it counts seconds only while the join keeps
        ' messages flowing.
        Dim t As New Timer With {.Interval = 1000}
        AddHandler t.Tick,
            Sub()
                ticks += 1
                ' A join that hangs is ended, so the test fails instead of hanging.
                If ticks = 60 Then f.Button6.PerformClick()
            End Sub
        t.Start()

        f.Button5.PerformClick()

        t.Dispose()
        ' Fewer than 60 ticks means the join ended by itself before the fallback clicked Button6.
        Assert.True(ticks < 60)
        Assert.StartsWith("入力ファイルを開けません", CStr(f.DataGridView1(2, 1).Value))
    End Sub

    <Fact>
    Sub JoinWithAnEmptyListStartsNothing()
        Dim f = Open()

        f.Button5.PerformClick()

        Assert.Empty(f.ListBox1.Items)
        Assert.Empty(Listed(f))
        ' Button5 keeps this caption, showing that no join was started.
        Assert.Equal("結合", f.Button5.Text)
    End Sub

    <Fact>
    Sub ForceEndStopsTheJoinerAndMarksTheRow()
        Dim pipe = Path.Combine(dir, "pipe.ts")
        ' mkfifo makes a named pipe whose reader blocks until data comes or the writer closes.
        Process.Start("mkfifo", """" & pipe & """").WaitForExit()
        Dim writer As FileStream = Nothing
        ' Opening a FIFO for writing blocks until a reader opens it, so it runs on a background
        ' thread, and writer stays Nothing until the joiner opens the pipe.
        Call New Threading.Thread(Sub() writer = New FileStream(pipe, FileMode.Open, FileAccess.Write)) With {.IsBackground = True}.Start()
        Dim f = Open(pipe, Ts("b.ts"))
        Dim ticks = 0
        Dim t As New Timer With {.Interval = 1000}
        AddHandler t.Tick,
            Sub()
                ticks += 1
                ' After one second, Button6 ends the joiner, which is still waiting on the pipe.
                If ticks = 1 Then f.Button6.PerformClick()
                ' A join that was not ended gets its input closed, so the test fails instead of hanging.
                If ticks = 10 Then writer?.Dispose()
            End Sub
        t.Start()

        f.Button5.PerformClick()

        t.Dispose()
        writer?.Dispose()
        Assert.Equal("強制終了", f.DataGridView1(4, 0).Value)
        Assert.Equal(Color.Red, f.DataGridView1(4, 0).Style.ForeColor)
        ' Fewer than 10 ticks means Button6 ended the join, not the fallback close of the pipe.
        Assert.True(ticks < 10)
    End Sub

    <Fact>
    Sub FolderSettingsSaveTheFoldersAndANewInputFolderClearsTheList()
        Dim input = Directory.CreateDirectory(Path.Combine(dir, "in")).FullName
        ' The root of dir is an output folder that surely exists.
        Dim output = Path.GetPathRoot(dir)
        Dim f = Open(Ts("a.ts"))
        Module1.srcPath = dir
        Dim shown = "", picked = ""

        ' The third step answers Form2 again: once the folder picker closes, Form2 is back on top,
        ' and WithDialogs counts it as a new dialog because it differs from the last one seen.
        WithDialogs(AddressOf f.入出力設定ToolStripMenuItem.PerformClick,
                    Sub(d)
                        shown = CType(d, Form2).TextBox1.Text
                        CType(d, Form2).Button1.PerformClick()
                    End Sub,
                    Sub(d) ClickButton(d, "OK"),
                    Sub(d)
                        picked = CType(d, Form2).TextBox2.Text
                        CType(d, Form2).TextBox1.Text = input
                        CType(d, Form2).TextBox2.Text = output
                        CType(d, Form2).Button3.PerformClick()
                    End Sub)

        Assert.Equal({dir, dir}, {shown, picked})
        Assert.Equal({input, output}, {Module1.srcPath, Module1.dstPath})
        Using fs = File.OpenRead(config)
            ' The settings file is a BinaryFormatter-serialized Settings with srcPath and dstPath.
            Dim saved = CType(New BinaryFormatter().Deserialize(fs), Settings)
            Assert.Equal({input, output}, {saved.srcPath, saved.dstPath})
        End Using
        ' A new input folder empties the list.
        Assert.Empty(Listed(f))
    End Sub

    <Fact>
    Sub FolderSettingsRefuseAMissingFolderAndCancelChangesNothing()
        Dim f = Open(Ts("a.ts"))
        Dim message = ""

        WithDialogs(AddressOf f.入出力設定ToolStripMenuItem.PerformClick,
                    Sub(d)
                        ' A folder that doesn't exist is saved with Button3, which raises a
                        ' message box; after OK, Form2 comes back on top and Button4 leaves.
                        CType(d, Form2).TextBox1.Text = Path.Combine(dir, "gone")
                        CType(d, Form2).Button3.PerformClick()
                    End Sub,
                    Sub(d)
                        message = MessageText(d)
                        ClickButton(d, "OK")
                    End Sub,
                    Sub(d) CType(d, Form2).Button4.PerformClick())

        Assert.Equal("入力TSファイルが格納されているフォルダを入力してください。", message)
        Assert.Equal("", Module1.srcPath)
        ' No settings file is written, Module1 keeps its empty path and the list is kept.
        Assert.False(File.Exists(config))
        Assert.Equal({"a.ts"}, Listed(f))
    End Sub
End Class
