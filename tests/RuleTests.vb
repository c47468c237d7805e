' The rules and error paths the jobs rest on.
<Collection("Form1")>
Public Class RuleTests
    ''' <summary>
    ''' Two 64-bit fields, the current (soft) and the maximum (hard) limit, match struct rlimit on
    ''' 64-bit Linux.
    ''' </summary>
    Private Structure RLimit
        Public Current As Long
        Public Maximum As Long
    End Structure
    Private Declare Function getrlimit Lib "libc" (resource As Integer, ByRef limit As RLimit) As Integer
    Private Declare Function setrlimit Lib "libc" (resource As Integer, ByRef limit As RLimit) As Integer
    ''' <summary>
    ''' Linux resource numbers: 1 caps the size of any file the process writes, and 9 caps its
    ''' virtual address space.
    ''' </summary>
    Private Const RLIMIT_FSIZE As Integer = 1
    Private Const RLIMIT_AS As Integer = 9

    Public Sub New()
        ' The MBR ends at sector &H2000, the image at &H2800.
        Harness.MakeImage("c.img", 10240, &HB, 2048, 6144)
        Harness.Disks("c.img")
    End Sub

    <Fact>
    Public Sub MbrParsingStopsAtTheFirstEmptySlot()
        ' Slot 2 has type 0, so parsing stops there and slot 3, at sector 300, is never listed.
        Harness.MakeImage("d.img", 4096, &HB, 100, 100, &HB, 200, 100, 0, 0, 0, &HB, 300, 100)
        Harness.Disks("d.img")
        Harness.Run({}, Sub(f)
                            f.RadioButton2.Checked = True
                            Assert.Equal({"Part00", "Part01"}, f.ListBox2.Items.Cast(Of String)())
                        End Sub)
    End Sub

    <Fact>
    Public Sub DisksOfAnotherDeviceTypeAreNotListed()
        Harness.MakeImage("d.img", 4096, &HB, 100, 100)
        ' DSK2: comes first in the registry's order, so the listed DSK1: is the second store.
        Harness.Disks("d.img", "c.img,3")
        Harness.Run({}, Sub(f)
                            ' The c.img entry of type 3 is left out, leaving d.img alone.
                            Assert.Equal({"DSK1:"}, f.ListBox1.Items.Cast(Of String)())
                            ' With no profile in its entry, the details show the image's file
                            ' name; 0x1000 is d.img's 4096 sectors.
                            Assert.StartsWith("DSK1: (d.img)   0x200 Bytes/Sector" & vbCrLf & "Total Sectors: 0x1000", f.Label3.Text)
                        End Sub)
        Harness.Disks("c.img,3")
        Harness.Run({}, Sub(f) Assert.Empty(f.ListBox1.Items))
    End Sub

    <Fact>
    Public Sub AnUnreadableMbrClosesTheForm()
        File.WriteAllBytes(Path.Combine(Harness.Folder, "empty.img"), {})
        Harness.Disks("empty.img")
        ' OK answers the error message, and by then the form has already closed.
        Dim run = Harness.Run({"OK"}, Sub(f) Assert.True(f.IsDisposed))
        Assert.Equal({"Cannot read MBR"}, run.Messages)
    End Sub

    <Fact>
    Public Sub TheUserPicksTheMbrOrTheIoctlSizeWhenTheyDiffer()
        ' An MBR end that is no whole number of 4 KB chunks: the dump is read a sector at a time.
        Dim odd = Harness.MakeImage("e.img", 10240, &HB, 63, 8000)
        Harness.Disks("e.img")
        For Each choice In {"Yes", "No"}
            ' choice answers the size question, and Save and OK follow it.
            Dim run = Harness.Run({choice, "Save", "OK"}, Sub(f) f.Button1.PerformClick())
            ' The IOCTL size, 10240 sectors, is 0x2800, and the MBR end, 63 + 8000 = 8063, is
            ' 0x1F7F.
            Assert.StartsWith("Size from IOCTL: 0x2800 sectors" & vbCrLf & "Size from MBR:    0x1F7F sectors", run.Messages(0))
            ' Yes keeps the MBR's 8063 sectors; No keeps the IOCTL's 10240, the whole image.
            Assert.Equal(Harness.Sectors(odd, 0, If(choice = "Yes", 8063, 10240)), Harness.Output("Dump.bin"))
        Next
        ' Without partitions there is no MBR size, and the IOCTL size is taken unasked.
        Dim blank = Harness.MakeImage("f.img", 4096)
        Harness.Disks("f.img")
        ' Done is the only message, so no size question was shown.
        Assert.Equal({"Done"}, Harness.Run({"Save", "OK"}, Sub(f) f.Button1.PerformClick()).Messages)
        Assert.Equal(blank, Harness.Output("Dump.bin"))
    End Sub

    <Fact>
    Public Sub AFailedReadEndsTheDumpWithAnError()
        ' The MBR ends at sector &H1800, past the image's end at &H1000.
        Harness.MakeImage("f.img", 4096, &HB, 2048, 4096)
        Harness.Disks("f.img")
        ' Yes picks the MBR size, whose sectors past 4096 cannot be read.
        Dim run = Harness.Run({"Yes", "Save", "OK"}, Sub(f)
                                                         f.Button1.PerformClick()
                                                         Assert.True(f.IsDisposed)
                                                     End Sub)
        ' Messages(0) is the size question, and the read error follows it with no Done after.
        Assert.StartsWith("Error System.IO.IOException: DISK_IOCTL_READ failed", run.Messages(1))
        Assert.Equal(2, run.Messages.Count)
    End Sub

    <Fact>
    Public Sub APartitionDumpWantsAPickedPartition()
        ' In partition mode with no slot picked in ListBox2, the dump stops at a warning and the
        ' form stays open.
        Dim run = Harness.Run({"OK"}, Sub(f)
                                          f.RadioButton2.Checked = True
                                          f.Button1.PerformClick()
                                          Assert.False(f.IsDisposed)
                                      End Sub)
        Assert.Equal({"Please select a partition"}, run.Messages)
        Assert.Null(Harness.Output("Part00.bin"))
    End Sub

    <Fact>
    Public Sub ADumpIsRefusedWhenSpaceOrMemoryIsShort()
        ' A hidden area of 2 GB, a byte count past the Integer range.
        Harness.MakeImage("g.img", 1, &HB, &H400000, 1)
        ' g.img's slot starts at &H400000 = 4194304 sectors, which is 2147483648 bytes, one past
        ' Integer.MaxValue, though the image itself is one sector.
        For Each resource In {RLIMIT_FSIZE, RLIMIT_AS}
            ' The file-size pass dumps g.img's hidden area, and the address-space pass dumps
            ' c.img's 2048 sectors (1 MB).
            Harness.Disks(If(resource = RLIMIT_FSIZE, "g.img", "c.img"))
            Dim saved As RLimit
            ' The current limits are kept so that the OK answer can put them back before the test
            ' process goes on.
            getrlimit(resource, saved)
            ' The limit is lowered while the save dialog closes and restored at the message box.
            Dim run = Harness.Run({"Save", "OK"},
                                  Sub(f)
                                      f.RadioButton3.Checked = True
                                      f.Button1.PerformClick()
                                      Assert.True(f.IsDisposed)
                                  End Sub,
                                  Sub(answer)
                                      Dim limit = saved
                                      If answer = "OK" Then
                                      ElseIf resource = RLIMIT_FSIZE Then
                                          ' 64 KB, far below what the hidden area needs.
                                          limit.Current = 65536
                                      Else
                                          ' The first field of /proc/self/statm is the virtual
                                          ' size in pages, taken here as 4096 bytes each; 1 MB
                                          ' more leaves little room for a buffer.
                                          limit.Current = CLng(File.ReadAllText("/proc/self/statm").Split(" "c)(0)) * 4096 + 1048576
                                      End If
                                      ' At OK the saved limit is set again; otherwise the lowered
                                      ' one applies from the save dialog's close onward.
                                      setrlimit(resource, limit)
                                  End Sub)
            ' Each limit gives its own message, and no Done follows.
            Assert.Equal({If(resource = RLIMIT_FSIZE, "Insufficient space" & vbCrLf & "on destination disk!", "Please allocate more memory")}, run.Messages)
            Assert.Null(Harness.Output("Hidden.bin"))
        Next
    End Sub

    <Fact>
    Public Sub ACancelledSaveDialogDumpsNothing()
        ' No takes the IOCTL size for c.img, whose MBR end (8192) and IOCTL size (10240) differ,
        ' and Cancel closes the save dialog.
        Dim run = Harness.Run({"No", "Cancel"}, Sub(f)
                                              f.Button1.PerformClick()
                                              Assert.False(f.IsDisposed)
                                          End Sub)
        ' Only the first line of each message is compared, split at the carriage return of vbCrLf;
        ' the one message is the size question.
        Assert.Equal({"Size from IOCTL: 0x2800 sectors"}, run.Messages.Select(Function(m) m.Split(Chr(13))(0)))
        ' A cancelled save leaves the form open and writes no file.
        Assert.Null(Harness.Output("Dump.bin"))
    End Sub
End Class
