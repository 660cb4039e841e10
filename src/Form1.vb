' Lists .ts files in a grid and runs the external TsConnector.exe over all listed files to produce
' one joined output, showing its console output live. Files come from a folder or file picker,
' drag and drop, or the command line; each passes through setFilesToDataGridView, and the grid is
' padded to 40 rows. The start button launches the process and two worker threads. The stdout
' thread feeds characters one at a time through Invoke into WriteListBox1. The stderr thread waits
' on the shared stdIn flag before replaying its text through WriteListBox1Error, so the two
' parsers never interleave on their shared line state while they fill ListBox1 and the status
' columns of the row named by dgvRowIndex. Source and destination folders persist in a binary
' settings file between runs.
Imports System.EventArgs

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.IO
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading

Public Class Form1

    ''' <summary>
    ''' These delegate fields let code off the UI thread reach controls through Me.Invoke; the
    ''' watcher threads use the two list-box ones.
    ''' </summary>
    Delegate Sub WriteButton5TextDelegate(ByVal Value As String)
    Private WriteButton5TextInstance As New WriteButton5TextDelegate(AddressOf WriteButton5Text)
    Delegate Sub WriteDataGridView1Delegate(ByVal i As Integer, ByVal Value As String)
    Private WriteDataGridView1Instance As New WriteDataGridView1Delegate(AddressOf WriteDataGridView1)
    Delegate Sub ForeColorDataGridView1Delegate(ByVal c As Integer, ByVal d As Integer, ByVal Value As Color)
    Private ForeColorDataGridView1Instance As New ForeColorDataGridView1Delegate(AddressOf ForeColorDataGridView1)
    Delegate Sub WriteListBoxDelegate(ByVal Value As Integer)
    Private WriteListBox1Instance As New WriteListBoxDelegate(AddressOf WriteListBox1)
    Delegate Sub WriteListBoxErrorDelegate(ByVal Value As Integer)
    Private WriteListBox1ErrorInstance As New WriteListBoxErrorDelegate(AddressOf WriteListBox1Error)

    ''' <summary>
    ''' Default widths of the five grid columns. 110+150+82+82 plus the 20-pixel scroll bar make the
    ''' 444 that Form1_Resize subtracts before giving column 0 the rest.
    ''' </summary>
    Const DataGridViewColumn0Width = 350
    Const DataGridViewColumn1Width = 110
    Const DataGridViewColumn2Width = 150
    Const DataGridViewColumn3Width = 82
    Const DataGridViewColumn4Width = 82
    Const DataGridViewScrollBarWidth = 20
    ''' <summary>
    ''' Order passed to CustomComparer, Ascending or Descending. None until the first sort.
    ''' </summary>
    Dim _sorder As SortOrder = SortOrder.None

    ''' <summary>
    ''' True from the start of a run until it ends. Button5, the header-click sort and the settings
    ''' menu return early while it is set, because DoEvents in the run's wait loop still delivers
    ''' clicks.
    ''' </summary>
    Dim bIsExecute As Boolean                               ' 実行中
    ''' <summary>
    ''' Grid row that receives status, start and end times. It is set from the tool's "処理開始" line
    ''' and reset to 0 after a run, a clear or a removal.
    ''' </summary>
    Dim dgvRowIndex As Integer = 0                          ' 行番号
    Dim ItemWidth As Integer

    ''' <summary>
    ''' Set on MouseDown and read by both mouse-move handlers and by DragDrop.
    ''' </summary>
    Dim dragBoxFromMouseDown As Rectangle                   ' Drag操作
    Dim rowIndexOfItemUnderMouseToDrop As Integer
    Dim rowIndexFromMouseDown As Integer

    Dim listRowIndexSelect As List(Of Integer) = New List(Of Integer) ' List行番号List

    ''' <summary>
    ''' Index of the ListBox1 item currently being written. Each completed line adds an empty item
    ''' and moves this on by one.
    ''' </summary>
    Dim List1Index As Integer = 0
    ''' <summary>
    ''' Shared by the stdout and stderr character parsers. A value of 13 means a CR arrived, and the
    ''' next character decides whether the line ends (LF) or is redrawn in place.
    ''' </summary>
    Dim Push As Byte                                        '改行処理(<CR>待ち)
    ''' <summary>
    ''' Separate line buffers: sTmp for stdout characters, sTmpS for WriteListBox1String, sTmpE for
    ''' stderr characters and sTmpES for WriteListBox1ErrorString.
    ''' </summary>
    Dim sTmp As System.Text.StringBuilder = New System.Text.StringBuilder
    Dim sTmpS As System.Text.StringBuilder = New System.Text.StringBuilder
    Dim sTmpE As System.Text.StringBuilder = New System.Text.StringBuilder
    Dim sTmpES As System.Text.StringBuilder = New System.Text.StringBuilder
    ''' <summary>
    ''' Holds one entry per ListBox1 item, kept in step by adding 0 whenever an item is added; paths
    ''' that write error text set the entry to 1.
    ''' </summary>
    Dim ListColor As List(Of Integer) = New List(Of Integer)

    ''' <summary>
    ''' 1 from the start of a join until the stdout watcher has read to the end. The stderr
    ''' watcher waits for 0.
    ''' </summary>
    Private stdIn As Integer = 0
    ''' <summary>
    ''' strDGV is the latest status text for column 2 and strDGVSV the one last written, so the cell
    ''' and its width are touched only when the status changes.
    ''' </summary>
    Dim strDGV As String = ""
    Dim strDGVSV As String = ""

    Public Sub New()
        InitializeComponent()
        ' MouseDown is wired here instead of with Handles; it records the start point that both
        ' move handlers compare against.
        AddHandler DataGridView1.MouseDown, AddressOf DataGridView1_MouseDown
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim file As String
        Dim bfile() As String

        ' An empty result from SelectFolder leaves the current list as it is.
        Dim buff As String = SelectFolder(Me, srcPath)
        If String.IsNullOrEmpty(buff) Then
            Return
        End If

        ' Only the chosen folder is searched, not its subfolders. The extension check below keeps
        ' names whose extension is exactly .ts in any letter case.
        bfile = System.IO.Directory.GetFiles(buff, "*.ts", SearchOption.TopDirectoryOnly)

        ' The list is replaced, and b counts only accepted files, so filled rows run contiguously
        ' from 0.
        DataGridView1.Rows.Clear()

        Dim b As Integer = 0
        For Each file In bfile
            If System.IO.Path.GetExtension(file).ToLower() = ".ts" Then

                setFilesToDataGridView(b, file)
                b = (b + 1)
            End If
        Next file
        ' The grid always shows at least 40 rows, blank ones included.
        If DataGridView1.RowCount < 40 Then
            DataGridView1.RowCount = 40
        End If
        DataGridView1.ClearSelection()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim file As String
        ' Nothing means no files were picked. Otherwise this follows the same flow as Button1 with
        ' the picked files.
        Dim bfile() As String = SelectFiles(srcPath)
        If bfile Is Nothing Then
            Return
        End If

        DataGridView1.Rows.Clear()

        Dim b As Integer = 0
        For Each file In bfile
            If System.IO.Path.GetExtension(file).ToLower() = ".ts" Then
                setFilesToDataGridView(b, file)
                b = (b + 1)
            End If
        Next file
        If DataGridView1.RowCount < 40 Then
            DataGridView1.RowCount = 40
        End If
        DataGridView1.ClearSelection()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim num As Integer = DataGridView1.Rows.Count

        ' Removes Rows.Count - 1 rows from the top, leaving only the last row; the grid is then
        ' set back to 40 rows with default widths.
        For i As Integer = 0 To num - 2
            DataGridView1.Rows.RemoveAt(0)
        Next

        DataGridView1.RowCount = 40

        DataGridView1.Columns(0).Width = DataGridViewColumn0Width
        DataGridView1.Columns(1).Width = DataGridViewColumn1Width
        DataGridView1.Columns(2).Width = DataGridViewColumn2Width
        DataGridView1.Columns(3).Width = DataGridViewColumn3Width
        DataGridView1.Columns(4).Width = DataGridViewColumn4Width

        DataGridView1.ClearSelection()

        dgvRowIndex = 0
    End Sub

    Private Sub Button4_Click(sender As System.Object, e As System.EventArgs) Handles Button4.Click
        Dim dgvTmp As DataGridView = DataGridView1

        If dgvTmp.SelectedRows.Count < 1 Then
            Return
        End If

        Dim itemCount As Integer = 0

        ' The new-row entry is skipped because the grid does not allow it to be removed.
        For Each row As DataGridViewRow In dgvTmp.SelectedRows
            If row.IsNewRow = False Then
                dgvTmp.Rows.Remove(row)
            End If
        Next

        Dim g As Graphics
        g = Graphics.FromHwnd(DataGridView1.Handle)
        Dim sf As New StringFormat

        ' Column 0's width is recomputed from scratch, so removing the longest path can shrink it.
        ' Example: it starts at the default 350 and becomes 420 if the remaining paths measure 300
        ' and 420.
        Dim Width0 As Integer = DataGridViewColumn0Width
        For c As Integer = 0 To dgvTmp.RowCount - 1
            Dim ItemWidth As Integer = g.MeasureString(dgvTmp(0, c).Value, dgvTmp.Font, Integer.MaxValue, sf).Width
            If (Width0 < ItemWidth) Then
                Width0 = ItemWidth
            End If
            If String.IsNullOrEmpty(dgvTmp(0, c).Value) = False Then
                itemCount += 1
            End If
        Next
        ' itemCount + 1 drops trailing blank rows and keeps one row past the filled ones before
        ' the sort and the padding to 40.
        dgvTmp.RowCount = itemCount + 1
        dgvTmp.Columns(0).Width = Width0

        ' Removing a row always ends in ascending order.
        _sorder = SortOrder.Ascending
        ' Because the order is set to Ascending here, the next header click gives Descending.
        DataGridView1.Sort(New CustomComparer(_sorder))

        If dgvTmp.RowCount < 40 Then
            dgvTmp.RowCount = 40
        End If

        dgvTmp.ClearSelection()

        dgvRowIndex = 0
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Dim dstfile As String = ""

        ' Guards against re-entry, since the DoEvents wait loop below lets this button be clicked
        ' again during a run.
        If bIsExecute Then
            Return
        End If

        ' An empty first row means there is nothing to join; the first row also names the output.
        If String.IsNullOrEmpty(DataGridView1(0, 0).Value) Then
            bIsExecute = False
            Return
        End If
        ' Closing and buttons 1 to 4 are disabled for the run. Button6 stays enabled so the run
        ' can be stopped.
        Me.ControlBox = False

        bIsExecute = True

        Button1.Enabled = False
        Button2.Enabled = False
        Button3.Enabled = False
        Button4.Enabled = False

        Dim outputname As String
        ' Output example: first row C:\rec\a.ts with empty dstPath gives C:\rec\a.000.ts; with
        ' dstPath D:\out it gives D:\out\a.000.ts.
        Dim outputpath As String = IIf(String.IsNullOrEmpty(dstPath),
            System.IO.Path.GetDirectoryName(DataGridView1(0, 0).Value),
            dstPath)

        If outputpath.Substring((outputpath.Length - 1), 1) <> "\" Then
            outputpath += "\"
        End If
        outputname = outputpath + System.IO.Path.GetFileNameWithoutExtension(DataGridView1(0, 0).Value) + ".000" + System.IO.Path.GetExtension(DataGridView1(0, 0).Value)

        Button5.Image = My.Resources.ajax_loader_2
        Button5.ForeColor = Color.DarkRed

        ' ListColor gains an entry with every ListBox1 item so the two stay the same length.
        ListBox1.Items.Add("")
        ListColor.Add(0)

        Dim myProcessStartInfo As System.Diagnostics.ProcessStartInfo =
            New System.Diagnostics.ProcessStartInfo
        Dim myProcess As New System.Diagnostics.Process
        myProcessStartInfo.FileName = "TsConnector.exe"

        myProcessStartInfo.RedirectStandardInput = False
        ' Redirecting output and error requires UseShellExecute to be False. The tool runs without
        ' a window.
        myProcessStartInfo.RedirectStandardOutput = True
        myProcessStartInfo.RedirectStandardError = True
        myProcessStartInfo.UseShellExecute = False
        myProcessStartInfo.CreateNoWindow = True

        ' Each row whose path is non-empty and has a folder part is quoted and space-separated in
        ' grid order, and the quoted output name goes last. Example: "C:\rec\a.ts" "C:\rec\b.ts"
        ' "C:\rec\a.000.ts".
        For i As Integer = 0 To DataGridView1.RowCount - 1
            If String.IsNullOrEmpty(DataGridView1(0, i).Value) = False AndAlso
                    String.IsNullOrEmpty(System.IO.Path.GetDirectoryName(DataGridView1(0, i).Value)) = False Then
                If 0 < i Then
                    dstfile += " "
                End If
                dstfile += """" + DataGridView1(0, i).Value + """"
            End If
        Next

        Button5.ForeColor = Color.DarkRed
        Button5.Image = My.Resources.ajax_loader_2
        Try
            myProcessStartInfo.Arguments = dstfile + " """ + outputname + """"
            myProcess = Process.Start(myProcessStartInfo)

            ' Invoke on the UI thread runs directly. Feeding CR then LF through the stdout parser
            ' closes the current list line and opens a new one before any tool output arrives.
            Me.Invoke(WriteListBox1Instance, 13)
            Me.Invoke(WriteListBox1Instance, 10)

            ' Set before either watcher starts, so the stderr watcher cannot see 0 first.
            stdIn = 1
            Dim standardOutputWatcher As New System.Threading.Thread(AddressOf standardOutputWatcherThread)
            ' Each pipe is read on its own thread, so neither pipe can fill while the other is
            ' being read.
            standardOutputWatcher.Start(myProcess.StandardOutput)

            Dim standardErrorWatcher As New System.Threading.Thread(AddressOf standardErrorWatcherThread)
            standardErrorWatcher.Start(myProcess.StandardError)

            ' Waits for the stderr watcher, which finishes only after the stdout watcher has set
            ' stdIn to 0. The watchers' Me.Invoke calls wait for the UI thread, so Sleep plus
            ' DoEvents keeps the message loop running where a blocking wait would stall them.
            Do While standardErrorWatcher.IsAlive
                System.Threading.Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop
            System.Threading.Thread.Sleep(20)

        Catch ex As Exception
            ' The message goes into the list as error text and into the current row's status; the
            ' trailing vbCrLf completes the line.
            WriteListBox1ErrorString(vbCrLf + ex.Message + vbCrLf)
        Finally
            ' Runs whether or not the start succeeded. If Process.Start threw, myProcess is still
            ' the unstarted Process created above.
            myProcess.Close()
            myProcess.Dispose()
            myProcess = Nothing
        End Try

        ' Restores the button's idle look and text and re-enables the controls disabled for the
        ' run.
        Button5.ForeColor = Color.Black
        Button5.Image = Nothing
        Button5.Text = "開始"

        Button1.Enabled = True
        Button2.Enabled = True
        Button3.Enabled = True
        Button4.Enabled = True

        dgvRowIndex = 0

        bIsExecute = False
        Me.ControlBox = True
    End Sub

    ''' <summary>
    ''' Finds TsConnector.exe among running processes through a Toolhelp snapshot and ends it. pid
    ''' keeps the last matching entry and stays 0 when none matches.
    ''' </summary>
    Private Sub Button6_Click(sender As System.Object, e As System.EventArgs) Handles Button6.Click

        Dim strName As String
        Dim pid As Integer

        Dim hSnapshot As Long                        'ハンドル保持用
        Dim oProcess As PROCESSENTRY32
        oProcess = New PROCESSENTRY32
        '-----------------------
        'スナップショットの取得
        '-----------------------
        hSnapshot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS, 0)

        If hSnapshot = -1 Then
            MsgBox("スナップショットの取得は失敗")
            Exit Sub
        End If
        ' Win32 requires dwSize to hold the structure size before Process32First is called.
        oProcess.dwSize = Marshal.SizeOf(oProcess)

        '-----------------------------
        'プロセスエントリの取得開始
        '-----------------------------
        If Process32First(hSnapshot, oProcess) = False Then
            MsgBox("プロセスエントリの取得は失敗")
            Exit Sub
        End If

        '----------------------------------
        'プロセスエントリ取得のループ処理
        '----------------------------------
        Do
            '------------------------------------------------------
            'プロセスがシステムを使用している旨のストリングの取得
            '------------------------------------------------------
            strName = oProcess.szExeFile

            ' Matches the executable name as a case-insensitive substring.
            If strName.IndexOf("TsConnector.exe", StringComparison.OrdinalIgnoreCase) > -1 Then
                pid = oProcess.th32ProcessID
            End If

        Loop While Process32Next(hSnapshot, oProcess)

        '------------------
        '後処理
        '------------------
        'CloseHandleはエラーになるので、CloseHandleの戻り値は無視する
        CloseHandle(hSnapshot)

        ' No joiner is running, so there is nothing to end or mark.
        If pid = 0 Then
            Exit Sub
        End If
        ' After ending the process, the handler waits one second, then marks the end-time column
        ' of the current row in red with 強制終了.
        ProcessTerminate(pid)
        System.Threading.Thread.Sleep(1000)
        ForeColorDataGridView1(4, dgvRowIndex, Color.Red)
        DataGridView1(4, dgvRowIndex).Value = "強制終了"

        Me.ControlBox = True
    End Sub

    Private Sub DataGridView1_CellMouseMove(sender As System.Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DataGridView1.CellMouseMove
        ' While the left button is held, a row drag starts once the pointer leaves the box
        ' recorded on MouseDown; DataGridView1_MouseMove does the same.
        If (e.Button And Windows.Forms.MouseButtons.Left) = Windows.Forms.MouseButtons.Left Then
            '--- この局所変数は、MouseDown時の座標から、マウスが移動した場合を判定 ---
            If dragBoxFromMouseDown <> Rectangle.Empty And Not dragBoxFromMouseDown.Contains(e.X, e.Y) Then
                DataGridView1.DoDragDrop(DataGridView1.Rows(rowIndexFromMouseDown), DragDropEffects.Move)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Compacts the grid, toggles the sort order and sorts; nothing happens during a run.
    ''' </summary>
    Private Sub DataGridView1_ColumnHeaderMouseClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DataGridView1.ColumnHeaderMouseClick
        If bIsExecute Then
            Return
        End If

        Dim indexCount As Integer = 0
        Dim gCount As Integer = DataGridView1.RowCount
        ' Removes rows with an empty column 0 before the new-row index so the sort sees only
        ' filled rows. On each removal c steps back so the row that moved up is checked, which
        ' keeps indexCount equal to c. Example: rows a, "", b remove index 1, then b is checked at
        ' 1 and gCount becomes 2.
        For c As Integer = 0 To gCount - 1
            If DataGridView1.NewRowIndex = c Then
                Exit For
            End If

            If String.IsNullOrEmpty(DataGridView1(0, c).Value) Then
                DataGridView1.Rows.RemoveAt(indexCount)
                gCount = gCount - 1
                c = c - 1
            Else
                indexCount = indexCount + 1
            End If
        Next
        DataGridView1.RowCount = gCount

        ' The order alternates between ascending and descending on each header click.
        If _sorder = SortOrder.Ascending Then
            _sorder = SortOrder.Descending
        Else
            _sorder = SortOrder.Ascending
        End If
        ' _sorder starts as None, so the first header click after load sorts ascending.
        DataGridView1.Sort(New CustomComparer(_sorder))

        If DataGridView1.RowCount < 40 Then
            DataGridView1.RowCount = 40
        End If

        DataGridView1.ClearSelection()
    End Sub
    Private Sub DataGridView1_DragDrop(sender As System.Object, e As System.Windows.Forms.DragEventArgs) Handles DataGridView1.DragDrop
        Dim files() As String
        Dim listRowIndex As Integer
        ' Row data comes from DoDragDrop in the move handlers; anything else is treated as a file
        ' list from outside.
        If e.Data.GetDataPresent(GetType(DataGridViewRow)) Then
            '-----------------------------------------------------------------
            ' DragDrop in the same DataGridView
            '-----------------------------------------------------------------
            ' 選択されているすべてのDataGridViewRowのIndexを取得する
            listRowIndexSelect.Clear()
            For Each row As DataGridViewRow In DataGridView1.Rows
                If row.Selected Then
                    listRowIndexSelect.Add(row.Index)
                End If
            Next
            '-----------------------------------------------------------------
            Dim p As Point = DataGridView1.PointToClient(New Point(e.X, e.Y))
            ' The drop point arrives in screen coordinates and is converted for HitTest, which
            ' gives -1 when it is not over a row.
            rowIndexOfItemUnderMouseToDrop =
                                DataGridView1.HitTest(p.X, p.Y).RowIndex

            ' Removal comes before insertion, so rows after the source index shift up by one
            ' before the row is inserted at the drop index.
            If e.Effect = DragDropEffects.Move AndAlso rowIndexOfItemUnderMouseToDrop <> -1 Then
                Dim row As DataGridViewRow =
                         e.Data.GetData(GetType(DataGridViewRow))
                DataGridView1.Rows.RemoveAt(rowIndexFromMouseDown)
                DataGridView1.Rows.Insert(rowIndexOfItemUnderMouseToDrop, row)
            End If

        Else
            '----------------------------------
            ' DragDrop from outside Application
            '----------------------------------
            '' File Drop
            files = CType(e.Data.GetData(DataFormats.FileDrop, False), String())

            If files IsNot Nothing Then

                ' listRowIndex stops at the first empty column-0 row, or at RowCount if there is
                ' none, so dropped files are appended after the existing ones.
                For listRowIndex = 0 To DataGridView1.RowCount - 1
                    If String.IsNullOrEmpty(DataGridView1(0, listRowIndex).Value) Then
                        Exit For
                    End If
                Next
                For Each file As String In files
                    If System.IO.Path.GetExtension(file).ToLower() = ".ts" Then
                        ' setFilesToDataGridView adds a grid row on each call while writing at
                        ' listRowIndex, so the grid grows by one row per accepted file.
                        setFilesToDataGridView(listRowIndex, file)
                        listRowIndex = (listRowIndex + 1)
                    End If
                Next file

                If DataGridView1.RowCount < 40 Then
                    DataGridView1.RowCount = 40
                End If

                DataGridView1.ClearSelection()
            End If
        End If

    End Sub
    Private Sub DataGridView1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles DataGridView1.DragEnter
        ' Accepts only file lists here; DragOver then replaces the effect.
        If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then

            e.Effect = DragDropEffects.Copy
        Else

            e.Effect = DragDropEffects.None
        End If

    End Sub

    Private Sub DataGridView1_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles DataGridView1.DragOver
        ' Sets Move for every drag, replacing DragEnter's Copy; the row branch of DragDrop
        ' proceeds only when the effect is Move.
        e.Effect = DragDropEffects.Move
    End Sub

    Private Sub DataGridView1_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' マウスの下の行番号と、ドラッグ開始を判定する矩形を記録する
        rowIndexFromMouseDown = DataGridView1.HitTest(e.X, e.Y).RowIndex
        If rowIndexFromMouseDown <> -1 Then
            ' The box is DragSize centred on the press point. Example: a 4x4 size at (100,50)
            ' gives Rectangle(98,48,4,4). It is Empty when the press is not on a row, so no drag
            ' starts.
            Dim dragSize As Size = SystemInformation.DragSize
            dragBoxFromMouseDown = New Rectangle(New Point(e.X - (dragSize.Width \ 2), e.Y - (dragSize.Height \ 2)), dragSize)
        Else
            dragBoxFromMouseDown = Rectangle.Empty
        End If
    End Sub

    Private Sub DataGridView1_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles DataGridView1.MouseMove
        If (e.Button And Windows.Forms.MouseButtons.Left) = Windows.Forms.MouseButtons.Left Then
            '--- この局所変数は、MouseDown時の座標から、マウスが移動した場合を判定 ---
            If dragBoxFromMouseDown <> Rectangle.Empty And Not dragBoxFromMouseDown.Contains(e.X, e.Y) Then
                DataGridView1.DoDragDrop(DataGridView1.Rows(rowIndexFromMouseDown), DragDropEffects.Move)
            End If
        End If
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Stored in the startup folder. FileMode.Create replaces any earlier file, and only
        ' srcPath and dstPath are kept.
        Dim configFile As String = Application.StartupPath + "\TsCsettings.config"

        Dim settings As Settings = New Settings()
        Dim binaryFormatter As BinaryFormatter = New BinaryFormatter()

        Dim fs As FileStream = New FileStream(configFile, FileMode.Create)

        With settings
            .srcPath = srcPath
            .dstPath = dstPath
        End With

        binaryFormatter.Serialize(fs, settings)
        fs.Close()

    End Sub

    Private Sub Form1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop

        Dim file As String
        ' Replaces the whole list, unlike a drop on the grid, which appends.
        Dim bfile() As String = e.Data.GetData(DataFormats.FileDrop, False)

        DataGridView1.Rows.Clear()

        Dim b As Integer = 0
        If (0 < bfile.Length) Then
            For Each file In bfile
                If System.IO.Path.GetExtension(file).ToLower() = ".ts" Then
                    setFilesToDataGridView(b, file)
                    b = (b + 1)
                End If
            Next file
        End If
        If DataGridView1.RowCount < 40 Then
            DataGridView1.RowCount = 40
        End If
        DataGridView1.ClearSelection()

    End Sub

    Private Sub Form1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Restores the saved folders, then lists any .ts files named on the command line.
        Dim configFile As String = Application.StartupPath + "\TsCsettings.config"

        If System.IO.File.Exists(configFile) Then
            Dim settings As Settings = New Settings()
            Dim binaryFormatter As BinaryFormatter = New BinaryFormatter()
            ' With SettingsBinder, deserialization throws SerializationException for any type
            ' other than Settings.
            binaryFormatter.Binder = New SettingsBinder()

            Dim fs As FileStream = New FileStream(configFile, FileMode.Open)
            settings = CType(binaryFormatter.Deserialize(fs), Settings)
            fs.Close()

            With settings
                srcPath = .srcPath
                dstPath = .dstPath
            End With

            If Not (String.IsNullOrEmpty(srcPath)) Then
                ' A stored folder that no longer exists is dropped.
                If Not (System.IO.Directory.Exists(srcPath)) Then
                    srcPath = ""
                End If
            End If
            ' An empty dstPath makes Button5 write the output beside the first listed file.
            If Not (String.IsNullOrEmpty(dstPath)) Then
                If Not (System.IO.Directory.Exists(dstPath)) Then
                    dstPath = ""
                End If
            End If
        Else
            srcPath = ""
            dstPath = ""
        End If

        DataGridView1.DefaultCellStyle.SelectionBackColor = System.Drawing.SystemColors.InactiveCaption
        DataGridView1.DefaultCellStyle.SelectionForeColor = Color.Black

        DataGridView1.Rows.Clear()

        ' Element 0 of GetCommandLineArgs is the program itself; iNum skips it, and only .ts
        ' arguments are listed.
        Dim sArgs() As String = System.Environment.GetCommandLineArgs()
        Dim item As String

        Dim iNum As Integer = 0
        Dim iNumFiles As Integer = 0

        If (1 < sArgs.Length) Then
            For Each item In sArgs
                If 0 < iNum Then
                    If System.IO.Path.GetExtension(item).ToLower() = ".ts" Then
                        setFilesToDataGridView(iNumFiles, item)
                        iNumFiles = (iNumFiles + 1)
                    End If
                End If
                iNum = iNum + 1
            Next
        End If
        If DataGridView1.RowCount < 40 Then
            DataGridView1.RowCount = 40
        End If
        DataGridView1.ClearSelection()

    End Sub

    Private Sub Form1_Resize(sender As System.Object, e As System.EventArgs) Handles Me.Resize
        ' Grows the grid by the change in form size and shifts the buttons with it. Example: width
        ' 900 with grid 700 gives w = 101 and grid 801; 801 - 444 = 357 > 350, so column 0 becomes
        ' 357. At a width of 762 or less nothing changes.
        If 762 < Me.Width Then

            Dim w As Integer = (Me.Width - DataGridView1.Width) - 99
            DataGridView1.Width = DataGridView1.Width + w

            If DataGridViewColumn0Width < (DataGridView1.Width - 444) Then
                DataGridView1.Columns(0).Width = DataGridView1.Width _
                                            - DataGridViewColumn1Width - DataGridViewColumn2Width - DataGridViewColumn3Width - DataGridViewColumn4Width - DataGridViewScrollBarWidth
            End If
            Button1.Left = Button1.Left + w
            Button2.Left = Button2.Left + w
            Button3.Left = Button3.Left + w
            Button4.Left = Button4.Left + w
            Button5.Left = Button5.Left + w
            Button6.Left = Button6.Left + w

        End If
        If 474 < Me.Height Then
            ' Same rule for height with 79 pixels of margin; only buttons 3 to 6 move down.
            Dim h As Integer = (Me.Height - DataGridView1.Height) - 79
            DataGridView1.Height = DataGridView1.Height + h

            Button3.Top = Button3.Top + h
            Button4.Top = Button4.Top + h
            Button5.Top = Button5.Top + h
            Button6.Top = Button6.Top + h
        End If
    End Sub

    Private Sub 入出力設定ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 入出力設定ToolStripMenuItem.Click
        If bIsExecute Then
            Return
        End If

        ' Form2 is shown modally. If srcPath differs after it closes, the list is cleared through
        ' Button3_Click.
        Dim f As Form2 = New Form2
        Dim p As String = srcPath

        f.ShowDialog(Me)
        f.Dispose()

        If p <> srcPath Then
            Button3_Click(sender, e)
        End If
    End Sub

    Private Sub バージョン情報ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles バージョン情報ToolStripMenuItem.Click
        MsgBox("    TsConnector" _
                      + vbCrLf + "      Ver 2.1.3.3")
    End Sub

    ''' <summary>
    ''' Adds one grid row per call, writes the full path to column 0 of row i, widens column 0 to
    ''' fit it and puts the last-write time in column 1. Names without a .ts extension leave the
    ''' grid untouched.
    ''' </summary>
    Private Sub setFilesToDataGridView(ByVal i As Integer, ByVal fileI As String)
        Dim g As Graphics = Graphics.FromHwnd(Me.DataGridView1.Handle)
        Dim ItemWidth As Integer
        Dim sf As New StringFormat

        Dim outputpath As String
        If System.IO.Path.GetExtension(fileI).ToLower() = ".ts" Then
            ' A relative name, as a command line gives, is listed with its folder.
            fileI = System.IO.Path.GetFullPath(fileI)
            ' RowCount grows first so row i exists even when i equals the previous count.
            DataGridView1.RowCount += 1
            DataGridView1(0, i).Value = fileI            ' ファイル名
            ' The measured pixel width only ever widens the column here.
            ItemWidth = g.MeasureString(fileI, Me.DataGridView1.Font, Integer.MaxValue, sf).Width
            If (Me.DataGridView1.Columns(0).Width < ItemWidth) Then
                Me.DataGridView1.Columns(0).Width = ItemWidth
            End If
            DataGridView1(1, i).Value = System.IO.File.GetLastWriteTime(fileI) ' 更新日時

            outputpath = dstPath
            If String.IsNullOrEmpty(outputpath) Then
                outputpath = System.IO.Path.GetDirectoryName(fileI)
            End If
            If outputpath.Substring((outputpath.Length - 1), 1) <> "\" Then
                outputpath += "\"
            End If
            outputpath = outputpath + System.IO.Path.GetFileNameWithoutExtension(fileI) + ".000" + System.IO.Path.GetExtension(fileI)
        End If

    End Sub
    Private Sub WriteButton5Text(ByVal Value As String)
        Button5.Text = Value
    End Sub
    Private Sub WriteDataGridView1(ByVal i As Integer, ByVal Value As String)
        DataGridView1(2, i).Value = Value
    End Sub
    Private Sub ForeColorDataGridView1(ByVal nCol As Integer, ByVal nRow As Integer, ByVal Value As Color)
        DataGridView1(nCol, nRow).Style.ForeColor = Value
    End Sub
    ' Thread
    Private Sub standardOutputWatcherThread(ByVal parameter As Object)
        ' Read returns one character code at a time, and each is sent by Invoke to WriteListBox1
        ' on the UI thread, so lines redrawn by CR show as they arrive. After EndOfStream, setting
        ' stdIn to 0 releases the stderr watcher.
        Dim sr As StreamReader = CType(parameter, StreamReader)

        stdIn = 1
        Do
            Me.Invoke(WriteListBox1Instance, sr.Read())
        Loop Until sr.EndOfStream
        sr.Close()
        stdIn = 0
    End Sub
    ' Thread
    Private Sub standardErrorWatcherThread(ByVal parameter As Object)
        ' Reads all of stderr, then waits in 10 ms steps until the stdout watcher finishes before
        ' replaying each character through WriteListBox1Error. Both parsers share Push and
        ' List1Index, so the wait keeps them from interleaving.
        Dim sr As StreamReader = CType(parameter, StreamReader)
        ' stderr is read while the joiner runs, so a full stderr pipe cannot block it.
        Dim errText As String = sr.ReadToEnd()
        sr.Close()

        Do
            System.Threading.Thread.Sleep(10)
        Loop Until stdIn = 0

        For Each c As Char In errText
            Me.Invoke(WriteListBox1ErrorInstance, AscW(c))
        Next
    End Sub

    ''' <summary>
    ''' Builds ListBox1 lines from stdout one character at a time. Code 0 is ignored and CR only
    ''' sets Push. LF after a CR ends the line and reads its keywords, while any other character
    ''' after a CR redraws the current item in place.
    ''' </summary>
    Private Sub WriteListBox1(ByVal Value As Integer)
        Dim g As Graphics = Graphics.FromHwnd(Me.DataGridView1.Handle)
        Dim sf As New StringFormat

        Select Case Value
            Case 0
            Case 13                             ' CR
                Push = 13
            Case 10                             ' LF
                If Push = 13 Then
                    ' A shorter redraw keeps the tail of the existing item. Example: item "abcdef"
                    ' with buffer "xyz" becomes "xyzdef".
                    If (sTmp.Length < ListBox1.Items(List1Index).Length) Then
                        sTmp.Append(ListBox1.Items(List1Index).ToString().Substring(sTmp.Length))
                    End If
                    ListBox1.Items(List1Index) = sTmp.ToString
                    ListBox1.Items.Add("")
                    ListColor.Add(0)
                    Push = 0
                    List1Index = (List1Index + 1)
                    ' Start and end times are the text after the first five characters. The "処理開始"
                    ' value is taken as a 1-based row number, so 3 selects row 2.
                    If -1 < sTmp.ToString.IndexOf("開始時刻") Then
                        DataGridView1(3, dgvRowIndex).Value = sTmp.ToString.Substring(5).Trim()
                    ElseIf -1 < sTmp.ToString.IndexOf("終了時刻") Then
                        DataGridView1(4, dgvRowIndex).Value = sTmp.ToString.Substring(5).Trim()
                    ElseIf -1 < sTmp.ToString.IndexOf("処理開始") Then
                        dgvRowIndex = CInt(sTmp.ToString.Substring(5).Trim()) - 1
                    ElseIf -1 < sTmp.ToString.IndexOf("接続完了") Then
                        strDGV = "PCR,PTS,DTS 接続完了 100%"
                    End If
                    ' Column 2 is written and widened only when the status changed since the last
                    ' write.
                    If Not (strDGV.Equals(strDGVSV)) Then
                        DataGridView1(2, dgvRowIndex).Value = strDGV
                        ItemWidth = g.MeasureString(strDGV, Me.DataGridView1.Font, Integer.MaxValue, sf).Width
                        If (Me.DataGridView1.Columns(2).Width < ItemWidth) Then
                            Me.DataGridView1.Columns(2).Width = ItemWidth
                        End If
                        strDGVSV = strDGV
                    End If

                    sTmp.Remove(0, sTmp.Length)
                Else
                    ' An LF without a preceding CR stays in the buffer as an ordinary character.
                    sTmp.Append(ChrW(Value))
                End If
            Case Else
                ' A character after a CR overwrites the current item without adding one. "検索中" and
                ' "接続中" lines set Button5's text from character 20 or 16 onward and set the
                ' status; the buffer then restarts with this character.
                If Push = 13 Then
                    If (sTmp.Length < ListBox1.Items(List1Index).Length) Then
                        sTmp.Append(ListBox1.Items(List1Index).ToString().Substring(sTmp.Length))
                    End If
                    ListBox1.Items(List1Index) = sTmp.ToString
                    If -1 < sTmp.ToString.IndexOf("検索中") Then
                        Button5.Text = sTmp.ToString.Substring(20).Trim()
                        strDGV = "PAT,PMT,GOP,PCR 検索中"
                    ElseIf -1 < sTmp.ToString.IndexOf("接続中") Then
                        Button5.Text = sTmp.ToString.Substring(16).Trim()
                        strDGV = "PCR,PTS,DTS 接続中"
                    End If
                    If Not (strDGV.Equals(strDGVSV)) Then
                        DataGridView1(2, dgvRowIndex).Value = strDGV
                        ItemWidth = g.MeasureString(strDGV, Me.DataGridView1.Font, Integer.MaxValue, sf).Width
                        If (Me.DataGridView1.Columns(2).Width < ItemWidth) Then
                            Me.DataGridView1.Columns(2).Width = ItemWidth
                        End If
                        strDGVSV = strDGV
                    End If
                    sTmp.Remove(0, sTmp.Length)
                    Push = 0
                End If
                sTmp.Append(ChrW(Value))
        End Select
        g.Dispose()
        sf.Dispose()
    End Sub

    ''' <summary>
    ''' String form of the stdout writer that decides only by the buffer's last characters after
    ''' appending. A CRLF ending is stripped, written and marked 1, and a new item is opened. A lone
    ''' CR overwrites the current item in place, and any other ending keeps buffering.
    ''' </summary>
    Private Sub WriteListBox1String(ByVal Value As String)
        sTmpS.Append(Value)

        Select Case sTmpS(sTmpS.Length - 1)
            Case ChrW(10)
                If sTmpS(sTmpS.Length - 2) = ChrW(13) Then
                    sTmpS.Remove((sTmpS.Length - 2), 2)

                    If (sTmpS.Length < ListBox1.Items(List1Index).Length) Then
                        sTmpS.Append(ListBox1.Items(List1Index).ToString().Substring(sTmpS.Length))
                    End If
                    ListBox1.Items(List1Index) = sTmpS.ToString
                    ListColor(List1Index) = 1
                    ListBox1.Items.Add("")
                    ListColor.Add(0)
                    List1Index = (List1Index + 1)

                    sTmpS.Remove(0, sTmpS.Length)
                End If
            Case ChrW(13)
                sTmpS.Remove((sTmpS.Length - 1), 1)
                If (sTmpS.Length < ListBox1.Items(List1Index).Length) Then
                    sTmpS.Append(ListBox1.Items(List1Index).ToString().Substring(sTmpS.Length))
                End If
                ListBox1.Items(List1Index) = sTmpS.ToString
                ListColor(List1Index) = 1

                sTmpS.Remove(0, sTmpS.Length)
        End Select
    End Sub

    ''' <summary>
    ''' Handles CR and LF like WriteListBox1 but with sTmpE and no keyword parsing. Every line it
    ''' writes is marked 1 in ListColor, and the line also becomes the current row's red status in
    ''' column 2, which widens to fit.
    ''' </summary>
    Private Sub WriteListBox1Error(ByVal Value As Integer)
        Dim g As Graphics = Graphics.FromHwnd(Me.DataGridView1.Handle)
        Dim sf As New StringFormat

        Select Case Value
            Case 0
            Case 13                             ' CR
                Push = 13
            Case 10                             ' LF
                If Push = 13 Then
                    If (sTmpE.Length < ListBox1.Items(List1Index).Length) Then
                        sTmpE.Append(ListBox1.Items(List1Index).ToString().Substring(sTmpE.Length))
                    End If
                    ListBox1.Items(List1Index) = sTmpE.ToString
                    ListColor(List1Index) = 1
                    ListBox1.Items.Add("")
                    ListColor.Add(0)
                    Push = 0
                    List1Index = (List1Index + 1)
                    ForeColorDataGridView1(2, dgvRowIndex, Color.Red)
                    DataGridView1(2, dgvRowIndex).Value = sTmpE.ToString()
                    ItemWidth = g.MeasureString(sTmpE.ToString, Me.DataGridView1.Font, Integer.MaxValue, sf).Width
                    If (Me.DataGridView1.Columns(2).Width < ItemWidth) Then
                        Me.DataGridView1.Columns(2).Width = ItemWidth
                    End If
                    sTmpE.Remove(0, sTmpE.Length)
                Else
                    sTmpE.Append(ChrW(Value))
                End If
            Case Else
                If Push = 13 Then
                    If (sTmpE.Length < ListBox1.Items(List1Index).Length) Then
                        sTmpE.Append(ListBox1.Items(List1Index).ToString().Substring(sTmpE.Length))
                    End If
                    ListBox1.Items(List1Index) = sTmpE.ToString
                    ListColor(List1Index) = 1
                    ForeColorDataGridView1(2, dgvRowIndex, Color.Red)
                    DataGridView1(2, dgvRowIndex).Value = sTmpE.ToString()
                    ItemWidth = g.MeasureString(sTmpE.ToString, Me.DataGridView1.Font, Integer.MaxValue, sf).Width
                    If (Me.DataGridView1.Columns(2).Width < ItemWidth) Then
                        Me.DataGridView1.Columns(2).Width = ItemWidth
                    End If
                    sTmpE.Remove(0, sTmpE.Length)
                    Push = 0
                End If
                sTmpE.Append(ChrW(Value))
        End Select
        g.Dispose()
        sf.Dispose()
    End Sub

    ''' <summary>
    ''' Follows the endings of WriteListBox1String and also sets the red status cell. From Button5's
    ''' Catch, the value vbCrLf + message + vbCrLf has only its trailing CRLF stripped, and the rest
    ''' becomes one item and the row's status.
    ''' </summary>
    Private Sub WriteListBox1ErrorString(ByVal Value As String)
        Dim g As Graphics = Graphics.FromHwnd(Me.DataGridView1.Handle)
        Dim sf As New StringFormat

        sTmpES.Append(Value)

        Select Case sTmpES(sTmpES.Length - 1)
            Case ChrW(10)
                If sTmpES(sTmpES.Length - 2) = ChrW(13) Then
                    sTmpES.Remove((sTmpES.Length - 2), 2)

                    If (sTmpES.Length < ListBox1.Items(List1Index).Length) Then
                        sTmpES.Append(ListBox1.Items(List1Index).ToString().Substring(sTmpES.Length))
                    End If
                    ListBox1.Items(List1Index) = sTmpES.ToString
                    ListColor(List1Index) = 1
                    ListBox1.Items.Add("")
                    ListColor.Add(0)
                    List1Index = (List1Index + 1)
                    ForeColorDataGridView1(2, dgvRowIndex, Color.Red)
                    DataGridView1(2, dgvRowIndex).Value = sTmpES.ToString()
                    ItemWidth = g.MeasureString(sTmpES.ToString, Me.DataGridView1.Font, Integer.MaxValue, sf).Width
                    If (Me.DataGridView1.Columns(2).Width < ItemWidth) Then
                        Me.DataGridView1.Columns(2).Width = ItemWidth
                    End If

                    sTmpES.Remove(0, sTmpES.Length)
                End If
            Case ChrW(13)
                sTmpES.Remove((sTmpES.Length - 1), 1)

                If (sTmpES.Length < ListBox1.Items(List1Index).Length) Then
                    sTmpES.Append(ListBox1.Items(List1Index).ToString().Substring(sTmpES.Length))
                End If
                ListBox1.Items(List1Index) = sTmpES.ToString
                ListColor(List1Index) = 1
                ForeColorDataGridView1(2, dgvRowIndex, Color.Red)
                DataGridView1(2, dgvRowIndex).Value = sTmpES.ToString()
                ItemWidth = g.MeasureString(sTmpES.ToString, Me.DataGridView1.Font, Integer.MaxValue, sf).Width
                If (Me.DataGridView1.Columns(2).Width < ItemWidth) Then
                    Me.DataGridView1.Columns(2).Width = ItemWidth
                End If
                sTmpES.Remove(0, sTmpES.Length)
        End Select
    End Sub

    ' 設定ファイルの読み込みで Settings 以外の型を受け付けない
    Private Class SettingsBinder
        Inherits SerializationBinder

        ''' <summary>
        ''' Returns Settings only when the stream's type name equals its full name, ignoring the
        ''' assembly name. Any other name throws, which stops Form1_Load's deserialization.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            If typeName = GetType(Settings).FullName Then
                Return GetType(Settings)
            End If
            Throw New SerializationException(typeName)
        End Function
    End Class

End Class
