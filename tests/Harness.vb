' Test helper: makes disk images for the coredll stand-in, runs Form1 on a UI thread of its own
' and answers its modal dialogs (message boxes, the save dialog) from a timer, as a user would.
Friend Class Harness
    Public Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ndump-tests")
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly answers As Queue(Of String)
    Private ReadOnly onDialog As Action(Of String)

    Private Sub New(answers As String(), onDialog As Action(Of String))
        Me.answers = New Queue(Of String)(answers)
        Me.onDialog = onDialog
    End Sub

    ''' <summary>Writes an image of seeded bytes whose MBR holds the given (type, start, count) slots.</summary>
    Public Shared Function MakeImage(name As String, totalSectors As Integer, ParamArray slots As Integer()) As Byte()
        Dim image(totalSectors * 512 - 1) As Byte
        Call New Random(totalSectors).NextBytes(image)
        Array.Clear(image, 446, 64)
        For i = 0 To slots.Length \ 3 - 1
            image(446 + i * 16 + 4) = CByte(slots(i * 3))
            BitConverter.GetBytes(slots(i * 3 + 1)).CopyTo(image, 446 + i * 16 + 8)
            BitConverter.GetBytes(slots(i * 3 + 2)).CopyTo(image, 446 + i * 16 + 12)
        Next
        Directory.CreateDirectory(Folder)
        File.WriteAllBytes(Path.Combine(Folder, name), image)
        Return image
    End Function

    ''' <summary>Names the disks for the stand-in: "image[,type[,profile]]" entries split by ';'.</summary>
    Public Shared Sub Disks(ParamArray entries As String())
        Environment.SetEnvironmentVariable("COREDLL_DISKS", String.Join(";", entries.Select(Function(e) Path.Combine(Folder, e))))
    End Sub

    ''' <summary>
    ''' Removes earlier dumps, opens Form1 (Form1_Load runs), then runs body on the same thread;
    ''' each dialog that opens is answered with the next of answers by the button of that name
    ''' ("Save" saves into Folder), after onDialog is called with that answer.
    ''' </summary>
    Public Shared Function Run(answers As String(), body As Action(Of Form1), Optional onDialog As Action(Of String) = Nothing) As Harness
        Dim h As New Harness(answers, onDialog)
        Dim failure As Exception = Nothing
        Directory.CreateDirectory(Folder)
        For Each dump In Directory.GetFiles(Folder, "*.bin")
            File.Delete(dump)
        Next
        Environment.CurrentDirectory = Folder
        Dim ui As New Threading.Thread(
            Sub()
                Dim timer As New Timer With {.Interval = 200}
                AddHandler timer.Tick, AddressOf h.Answer
                ' An exception that a form's event raises fails the run, as it would end the program.
                Dim onError As Threading.ThreadExceptionEventHandler = Sub(sender, e) failure = e.Exception
                AddHandler Application.ThreadException, onError
                timer.Start()
                Dim form As New Form1()
                Try
                    form.Show()
                    Application.DoEvents()
                    body(form)
                Catch ex As Exception
                    failure = ex
                End Try
                timer.Stop()
                RemoveHandler Application.ThreadException, onError
                If Not form.IsDisposed Then form.Close()
            End Sub)
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Throw New Exception("Form1 failed", failure)
        Return h
    End Function

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) Not TypeOf f Is Form1 AndAlso f.Visible).ToList()
            Dim text = dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If text IsNot Nothing Then Messages.Add(CStr(text.GetValue(dialog)))
            Dim answer = If(answers.Count > 0, answers.Dequeue(), "Cancel")
            If onDialog IsNot Nothing Then onDialog(answer)
            Dim controls = AllControls(dialog)
            If answer = "Save" Then
                Dim name = controls.OfType(Of ComboBox)().First(Function(c) c.Text.EndsWith(".bin"))
                name.Text = Path.Combine(Folder, name.Text)
            End If
            Dim button = controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = answer)
            ' Pressed after this tick returns, so that a dialog the press opens gets its own answer.
            dialog.BeginInvoke(New MethodInvoker(Sub() If button Is Nothing Then dialog.Close() Else button.PerformClick()))
        Next
    End Sub

    Private Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>The file a dump wrote into Folder, or Nothing.</summary>
    Public Shared Function Output(name As String) As Byte()
        Dim file = Path.Combine(Folder, name)
        Return If(IO.File.Exists(file), IO.File.ReadAllBytes(file), Nothing)
    End Function

    Public Shared Function Sectors(image As Byte(), start As Integer, count As Integer) As Byte()
        Return image.Skip(start * 512).Take(count * 512).ToArray()
    End Function
End Class
