Imports System.Reflection

''' <summary>
''' Shared steps of the tests: a temporary folder, .ts files, Form1 windows, protected events
''' raised as the controls raise them, and modal dialogs answered from a timer.
''' </summary>
Public MustInherit Class FormTestBase
    Implements IDisposable

    Protected ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "tsc-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly config As String = Path.Combine(Application.StartupPath, "TsCsettings.config")
    Private ReadOnly opened As New List(Of Form)

    Protected Sub New()
        Directory.CreateDirectory(dir)
        File.Delete(config)
        Module1.srcPath = ""
        Module1.dstPath = ""
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f In opened
            f.Dispose()
        Next
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>Writes packets 188-byte TS packets, each sync byte followed by fill.</summary>
    Protected Function Ts(name As String, Optional packets As Integer = 2, Optional fill As Byte = 1) As String
        Dim data(packets * 188 - 1) As Byte
        For i = 0 To data.Length - 1
            data(i) = If(i Mod 188 = 0, CByte(&H47), fill)
        Next
        Return Save(name, data)
    End Function

    Protected Function Save(name As String, data As Byte()) As String
        Dim p = Path.Combine(dir, name)
        File.WriteAllBytes(p, data)
        Return p
    End Function

    ''' <summary>Shows a Form1 and lists files as a drop on the form does.</summary>
    Protected Function Open(ParamArray files() As String) As Form1
        Dim f = Track(New Form1())
        f.Show()
        Application.DoEvents()
        If files.Length > 0 Then Raise(f, "OnDragDrop", FileDrop(files))
        Return f
    End Function

    Protected Function Track(Of T As Form)(f As T) As T
        opened.Add(f)
        Return f
    End Function

    Protected Shared Function Listed(f As Form1) As String()
        Return (From r As DataGridViewRow In f.DataGridView1.Rows
                Let v = CStr(r.Cells(0).Value)
                Where Not String.IsNullOrEmpty(v)
                Select Path.GetFileName(v)).ToArray()
    End Function

    Protected Shared Function FileDrop(ParamArray files() As String) As DragEventArgs
        Return New DragEventArgs(New DataObject(DataFormats.FileDrop, files), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.None)
    End Function

    ''' <summary>Calls a control's protected OnXxx method, which raises the event Form1 handles.</summary>
    Protected Shared Sub Raise(c As Control, method As String, e As EventArgs)
        c.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(c, {e})
    End Sub

    Protected Shared Sub ClickButton(c As Control, text As String)
        Find(Of Button)(c, text).PerformClick()
    End Sub

    Protected Shared Function Find(Of T As Control)(c As Control, text As String) As T
        For Each k As Control In c.Controls
            If TypeOf k Is T AndAlso k.Text = text Then Return DirectCast(k, T)
            Dim found = Find(Of T)(k, text)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>The text of a MsgBox, which Mono's message box paints instead of a label.</summary>
    Protected Shared Function MessageText(box As Form) As String
        Return CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
    End Function

    ''' <summary>
    ''' Runs act; each modal dialog that comes to the top meanwhile gets the next step, in order.
    ''' A dialog beyond the steps is closed and counted, so that a test fails instead of hanging.
    ''' </summary>
    Protected Shared Sub WithDialogs(act As Action, ParamArray steps() As Action(Of Form))
        Dim done = 0
        Dim seen As Form = Nothing
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick,
            Sub()
                Dim top = Application.OpenForms(Application.OpenForms.Count - 1)
                If top IsNot seen AndAlso top.Modal AndAlso top.Visible Then
                    seen = top
                    done += 1
                    If done <= steps.Length Then
                        top.BeginInvoke(steps(done - 1), top)
                    Else
                        top.BeginInvoke(New Action(AddressOf top.Close))
                    End If
                End If
            End Sub
        t.Start()
        Try
            act()
        Finally
            t.Dispose()
        End Try
        Assert.Equal(steps.Length, done)
    End Sub
End Class
