' Shared helpers for the program: a row comparer for natural-order sorting of DataGridView rows,
' and the Settings shape that holds two folder paths on disk. Module1 holds the current folder
' paths, folder and .ts file pickers, a bitwise CRC over a byte array, and kernel32 and advapi32
' declarations used to terminate a process by ID. Module1.srcPath and dstPath are the state Form2
' loads from and saves into.
Imports System.Globalization
Imports System.Text
Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' Orders DataGridView rows cell by cell, padding digit runs to nineteen places so numbers sort
''' by value: "ep2" and "ep10" become "ep" followed by 0000000000000000002 and 0000000000000000010.
''' </summary>
Public Class CustomComparer
    Implements IComparer
    Private sOrder As Integer
    Private objComparer As Comparer

    Public Sub New(order As SortOrder)
        ' Descending maps to -1 and anything else to 1; Compare multiplies its result by this, so
        ' one key routine serves both directions.
        sOrder = IIf(order = SortOrder.Descending, -1, 1)
        ' Keys are compared as strings under current-culture rules; the zero padding is what makes
        ' embedded numbers order by value.
        objComparer = New Comparer(CultureInfo.CurrentCulture)
    End Sub
    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        '２つのデータを比較する
        Dim rtn As Integer = 0
        Dim row1 As DataGridViewRow = DirectCast(x, DataGridViewRow)
        Dim row2 As DataGridViewRow = DirectCast(y, DataGridViewRow)
        ' 数値切り出し用
        Dim buf1 As New System.Text.StringBuilder()
        Dim buf2 As New System.Text.StringBuilder()
        ' Holds the digit run being built. Both row loops share it, so each loop flushes it and
        ' resets it to 0 when it finishes.
        Dim intNum As Long = 0
        For i As Integer = 0 To row1.Cells.Count - 1
            ' Every cell needs a non-Nothing Value, and row2 at least as many cells as row1. A
            ' digit run above Long.MaxValue throws OverflowException. A run whose value is
            ' zero, such as "00", adds nothing to the key.
            For j As Integer = 0 To row1.Cells(i).Value.ToString().Length - 1
                If Not IsNumeric(row1.Cells(i).Value.ToString().Substring(j, 1)) Then
                    ' A non-digit ends a run, so the pending number is written padded before the
                    ' character itself. For example, 42 gives nineteen zeros plus "42", which is
                    ' 21 characters, and Substring(2) keeps the last nineteen:
                    ' 0000000000000000042.
                    If intNum <> 0 Then
                        buf1.Append(("0000000000000000000" & intNum).Substring(CStr(intNum).Length))
                        intNum = 0
                    End If
                    buf1.Append(row1.Cells(i).Value.ToString().Substring(j, 1))
                Else
                    intNum = intNum * 10 + CInt(row1.Cells(i).Value.ToString().Substring(j, 1))
                End If
            Next
            ' Flushes a run that reaches the end of the text, as in "ep10".
            If intNum <> 0 Then
                buf1.Append(("0000000000000000000" & intNum).Substring(CStr(intNum).Length))
                intNum = 0
            End If
            For k As Integer = 0 To row2.Cells(i).Value.ToString().Length - 1
                If Not IsNumeric(row2.Cells(i).Value.ToString().Substring(k, 1)) Then
                    If intNum <> 0 Then
                        buf2.Append(("0000000000000000000" & intNum).Substring(CStr(intNum).Length))
                        intNum = 0
                    End If
                    buf2.Append(row2.Cells(i).Value.ToString().Substring(k, 1))
                Else
                    intNum = intNum * 10 + CInt(row2.Cells(i).Value.ToString().Substring(k, 1))
                End If
            Next
            If intNum <> 0 Then
                buf2.Append(("0000000000000000000" & intNum).Substring(CStr(intNum).Length))
                intNum = 0
            End If
            ' Cells are compared in column order and the first unequal cell decides. After equal
            ' cells, both buffers are cleared so the next cell starts fresh.
            rtn = objComparer.Compare(buf1.ToString(), buf2.ToString())

            If rtn <> 0 Then
                Exit For
            End If
            buf1.Remove(0, buf1.Length)
            buf2.Remove(0, buf2.Length)
        Next
        ' Gives 0 when all cells are equal; otherwise the sign is flipped for descending order.
        Return rtn * sOrder
    End Function
End Class

''' <summary>
''' BinaryFormatter records this type and its field names in the file, so renaming or moving them
''' changes what gets written.
''' </summary>
<Serializable()> _
Public Class Settings
    Public srcPath As String
    Public dstPath As String
End Class

Module Module1
    ''' <summary>
    ''' Current input and output folders, shared between Form2 and any code that reads them.
    ''' </summary>
    Public srcPath As String
    Public dstPath As String

    Public Const TH32CS_SNAPPROCESS As Long = 2
    Public Const MAX_PATH As Integer = 260

    Public Declare Auto Function GetLastError Lib "kernel32" () As Integer
    Public Declare Auto Function CreateToolhelp32Snapshot Lib "kernel32" (ByVal dwFlag As Integer, ByVal th32ProcessID As Integer) As Integer
    ''' <summary>
    ''' Declared Ansi, so szExeFile marshals as a single-byte string of MAX_PATH characters. The
    ''' Win32 contract requires dwSize to be set before the first call.
    ''' </summary>
    Public Declare Ansi Function Process32First Lib "kernel32" (ByVal hSnapshot As Integer, ByRef lppe As PROCESSENTRY32) As Integer
    Public Declare Ansi Function Process32Next Lib "kernel32" (ByVal hSnapshot As Integer, ByRef lppe As PROCESSENTRY32) As Integer
    Public Declare Auto Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Public Declare Auto Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Public Declare Auto Function TerminateProcess Lib "kernel32" (ByVal hProcess As Integer, ByVal uExitCode As Integer) As Integer
    Public Declare Auto Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hwnd As Integer, ByVal lpdwProcessId As Integer) As Integer
    Public Declare Auto Function AdjustTokenPrivileges Lib "advapi32.dll" (ByVal TokenHandle As Integer, ByVal DisableAllPrivileges As Integer, ByRef NewState As TOKEN_PRIVILEGES, ByVal BufferLength As Integer, ByRef PreviousState As TOKEN_PRIVILEGES, ByRef ReturnLength As Integer) As Integer
    Public Declare Auto Function OpenProcessToken Lib "advapi32.dll" (ByVal ProcessHandle As Integer, ByVal DesiredAccess As Integer, ByRef TokenHandle As Integer) As Integer
    Public Declare Auto Function LookupPrivilegeValue Lib "advapi32.dll" (ByVal lpSystemName As String, ByVal lpName As String, ByRef lpLuid As LUID) As Integer
    Public Declare Auto Function GetCurrentProcess Lib "kernel32.dll" () As Integer

    ''' <summary>
    ''' Returns the chosen folder, or an empty string when the dialog is cancelled, which is what
    ''' callers test with String.IsNullOrEmpty.
    ''' </summary>
    Public Function SelectFolder(ByVal fm As Form, ByVal defolt As String) As String
        Dim fbd As FolderBrowserDialog
        Dim rtn As String = ""
        fbd = New FolderBrowserDialog()
        fbd.Description = "フォルダを指定してください。"
        fbd.RootFolder = Environment.SpecialFolder.Desktop
        fbd.SelectedPath = defolt
        fbd.ShowNewFolderButton = True
        If fbd.ShowDialog(fm) = DialogResult.OK Then
            rtn = fbd.SelectedPath
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Returns every selected path, or Nothing on cancel, so callers must check before iterating.
    ''' </summary>
    Public Function SelectFiles(ByVal defolt As String) As String()
        Dim ofd As New OpenFileDialog()
        ofd.FileName = "default.ts"
        ofd.InitialDirectory = defolt
        ofd.Filter = "tsファイル(*.ts)|*.ts|全てのファイル(*.*)|*.*"
        ofd.FilterIndex = 1
        ofd.Title = "ファイルを選択してください"
        ofd.RestoreDirectory = True
        ofd.CheckFileExists = True
        ofd.CheckPathExists = True
        ofd.Multiselect = True
        If ofd.ShowDialog() = DialogResult.OK Then
            Return ofd.FileNames
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Processes each byte most significant bit first. Whenever the register's top bit differs from
    ''' the incoming bit, the shifted value is XORed with &amp;H4C11DB7. The register starts at all
    ''' ones and is returned with no final inversion, so an empty array returns &amp;HFFFFFFFF.
    ''' </summary>
    Public Function CRC32(ByVal buff() As Byte) As Long
        Dim crc As Long = &HFFFFFFFFL
        Dim i As Integer
        Dim byt As Integer
        Dim bit As Integer
        Dim msb As Integer
        Dim j As Integer
        For i = 0 To buff.Length - 1
            byt = buff(i)
            For j = 0 To 7
                bit = (byt >> (7 - j)) And 1
                msb = 0
                If (crc And &H80000000L) <> 0 Then
                    msb = 1
                End If
                ' Long is 64 bits wide, so the shift can carry bit 31 into bit 32; the mask below
                ' brings the value back to 32 bits.
                crc <<= 1
                If (msb Xor bit) <> 0 Then
                    crc = crc Xor &H4C11DB7L
                End If
                crc = crc And &HFFFFFFFFL
            Next
        Next
        Return crc
    End Function

    ''' <summary>
    ''' Enables SeDebugPrivilege on this process's token, then opens the target process and
    ''' terminates it. Returns True only when TerminateProcess reports success; an ID of 0, a zero
    ''' handle or any error skipped by On Error Resume Next leaves the default False.
    ''' </summary>
    Public Function ProcessTerminate(ByVal lProcessID As Integer) As Boolean
        On Error Resume Next
        Dim lReturnLength As Integer
        Dim lExitCode As Integer
        Dim hCurrentProcess As Integer
        Dim hToken As Integer
        Dim hProcess As Integer
        Dim tLuid As LUID
        Dim tNewState As TOKEN_PRIVILEGES
        Dim tPrevState As TOKEN_PRIVILEGES
        If lProcessID <> 0 Then
            hCurrentProcess = GetCurrentProcess()
            OpenProcessToken(hCurrentProcess, 40, hToken)
            LookupPrivilegeValue("", "SeDebugPrivilege", tLuid)
            tNewState.PrivilegeCount = 1
            tNewState.TheLuid = tLuid
            tNewState.Attributes = 2
            ' Nothing here restores tPrevState, so if the adjustment succeeds, the privilege stays
            ' enabled for the rest of this process's life.
            AdjustTokenPrivileges(hToken, 0, tNewState, Len(tPrevState), tPrevState, lReturnLength)
            hProcess = OpenProcess(1, 0, lProcessID)
            If hProcess <> 0 Then
                ' lExitCode is never assigned, so the target exits with code 0.
                ProcessTerminate = TerminateProcess(hProcess, lExitCode) <> 0
                CloseHandle(hProcess)
            End If
        End If
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Field order and sizes follow the native layouts because these structures are passed ByRef to
    ''' kernel32 and advapi32.
    ''' </summary>
    Public Structure LUID
        Public LowPart As Integer
        Public HighPart As Integer
    End Structure

    Public Structure LUID_AND_ATTRIBUTES
        Public pLuid As LUID
        Public Attributes As Integer
    End Structure

    Public Structure PROCESSENTRY32
        Public dwSize As Integer
        Public cntUsage As Integer
        Public th32ProcessID As Integer
        Public th32DefaultHeapID As Integer
        Public th32ModuleID As Integer
        Public cntThreads As Integer
        Public th32ParentProcessID As Integer
        Public pcPriClassBase As Integer
        Public dwFlags As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> _
        Public szExeFile As String
    End Structure

    ''' <summary>
    ''' Holds exactly one LUID and its attributes, matching the PrivilegeCount of 1 that
    ''' ProcessTerminate sets.
    ''' </summary>
    Public Structure TOKEN_PRIVILEGES
        Public PrivilegeCount As Integer
        Public TheLuid As LUID
        Public Attributes As Integer
    End Structure
End Module
