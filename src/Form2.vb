' A dialog for choosing the input and output folders. It fills both boxes from Module1.srcPath and
' dstPath on load and lets the user browse for or type each folder. On confirm it checks that each
' non-empty folder exists, stores both values back into Module1 and writes them as a
' binary-serialized Settings object next to the executable.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Public Class Form2

    ''' <summary>
    ''' Picking the input folder also copies it into the output box, so output defaults to the input
    ''' folder. Button2 changes only the output, though it also starts browsing from the current
    ''' input path.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Rtn As String = ""
        Rtn = Module1.SelectFolder(Me, Module1.srcPath)
        If Not String.IsNullOrEmpty(Rtn) Then
            TextBox1.Text = Rtn
            TextBox2.Text = Rtn
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim Rtn As String = ""
        Rtn = Module1.SelectFolder(Me, Module1.srcPath)
        If Not String.IsNullOrEmpty(Rtn) Then
            TextBox2.Text = Rtn
        End If
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' An empty box skips the check and is saved empty; otherwise the folder must exist.
        If Not String.IsNullOrEmpty(TextBox1.Text) Then
            If Not IO.Directory.Exists(TextBox1.Text) Then
                MsgBox("入力TSファイルが格納されているフォルダを入力してください。", MsgBoxStyle.Critical)
                Exit Sub
            End If
        End If

        If Not String.IsNullOrEmpty(TextBox2.Text) Then
            If Not IO.Directory.Exists(TextBox2.Text) Then
                MsgBox("出力TSファイルを格納するフォルダを入力してください。", MsgBoxStyle.Critical)
                Exit Sub
            End If
        End If

        ' Module1 is updated along with the file, so later readers such as Form2_Load see the new
        ' folders without rereading the file.
        Dim newSetting As New Settings
        With newSetting
            .srcPath = TextBox1.Text
            .dstPath = TextBox2.Text
        End With
        Module1.srcPath = TextBox1.Text
        Module1.dstPath = TextBox2.Text
        Dim fm As New BinaryFormatter
        ' FileMode.Create replaces any earlier settings file rather than appending to it.
        Dim fs As New FileStream(Application.StartupPath & "\TsCsettings.config", Filemode.Create)
        fm.Serialize(fs, newSetting)

        fs.Close()

        newSetting = Nothing

        Me.Close()

    End Sub

    ''' <summary>
    ''' Closes without saving, so Module1's paths and the settings file stay as they were.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Me.Close()
    End Sub

    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TextBox1.Text = Module1.srcPath
        TextBox2.Text = Module1.dstPath
    End Sub
End Class
