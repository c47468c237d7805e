' One test for each job of NDump, driving Form1 through its controls.
<Collection("Form1")>
Public Class JobTests
    Private ReadOnly image As Byte()

    Public Sub New()
        ' a.img has 8192 sectors, with slots at 2048 (4096 sectors) and 6144 (2048 sectors). Its
        ' MBR therefore ends at the image's own end, and no size question comes up when it is
        ' dumped.
        image = Harness.MakeImage("a.img", 8192, &HB, 2048, 4096, &H83, 6144, 2048)
        Harness.MakeImage("b.img", 4096, &HB, 1024, 3072)
        ' a.img, named first, turns up as DSK1: with its FLASHDRV profile, and b.img as DSK2:.
        Harness.Disks("a.img,2,FLASHDRV", "b.img,2,SDMMC")
    End Sub

    <Fact>
    Public Sub ListsDisksFromTheRegistry()
        ' In the registry's order DSK2: is listed first, so index 1 in the other tests picks
        ' DSK1:, which is a.img.
        Harness.Run({}, Sub(f) Assert.Equal({"DSK2:", "DSK1:"}, f.ListBox1.Items.Cast(Of String)()))
    End Sub

    <Fact>
    Public Sub ListsDisksFromTheStoreManager()
        Dim marker = "/windows/k.coredll.dll"
        ' While this file exists the disks are listed in entry order instead; Finally deletes it
        ' so the other tests keep the registry's order.
        Directory.CreateDirectory("/windows")
        File.WriteAllBytes(marker, {})
        Try
            Harness.Run({}, Sub(f) Assert.Equal({"DSK1:", "DSK2:"}, f.ListBox1.Items.Cast(Of String)()))
        Finally
            File.Delete(marker)
        End Try
    End Sub

    <Fact>
    Public Sub PickingADiskShowsItsDetailsAndEnablesTheDump()
        Harness.Run({}, Sub(f)
                            f.ListBox1.SelectedIndex = 1
                            ' 0x2000 is a.img's 8192 sectors, and 0x200 is the 512 bytes of each.
                            Assert.Equal("DSK1: (FLASHDRV)   0x200 Bytes/Sector" & vbCrLf & "Total Sectors: 0x2000" & vbCrLf, f.Label3.Text)
                            Assert.True(f.RadioButton1.Enabled And f.RadioButton2.Enabled And f.RadioButton3.Enabled And f.Button1.Enabled)
                        End Sub)
        ' With no disks named nothing can be picked, and the dump button stays disabled.
        Harness.Disks()
        Harness.Run({}, Sub(f) Assert.False(f.Button1.Enabled))
    End Sub

    <Fact>
    Public Sub PartitionModeListsTheSlotsAndShowsThePickedOne()
        Harness.Run({}, Sub(f)
                            f.ListBox1.SelectedIndex = 1
                            f.RadioButton2.Checked = True
                            Assert.Equal({"Part00", "Part01"}, f.ListBox2.Items.Cast(Of String)())
                            f.ListBox2.SelectedIndex = 1
                            ' Part01 is the second slot: its start, 6144, is 0x1800, and its 2048
                            ' sectors are 0x800.
                            Assert.EndsWith("Part01" & vbCrLf & "Starting sect: 0x1800" & vbCrLf & "Partition Size:0x800 sectors", f.Label3.Text)
                            ' Partition mode again, on the other disk: the list is that disk's alone.
                            f.RadioButton3.Checked = True
                            f.ListBox1.SelectedIndex = 0
                            f.RadioButton2.Checked = True
                            ' Index 0 is b.img, whose single slot gives one entry.
                            Assert.Equal({"Part00"}, f.ListBox2.Items.Cast(Of String)())
                        End Sub)
    End Sub

    <Fact>
    Public Sub HiddenAreaModeShowsTheSectorsBeforeTheFirstPartition()
        Harness.Run({}, Sub(f)
                            f.ListBox1.SelectedIndex = 1
                            f.RadioButton3.Checked = True
                            ' The hidden area is the 2048 sectors, 0x800, that come before a.img's
                            ' first partition.
                            Assert.EndsWith("Hidden sectors: 0x800", f.Label3.Text)
                        End Sub)
    End Sub

    <Fact>
    Public Sub DumpsTheWholeDisk()
        ' Save answers the save dialog and OK answers the Done message box that follows.
        Dim run = Harness.Run({"Save", "OK"}, Sub(f)
                                                  f.ListBox1.SelectedIndex = 1
                                                  f.Button1.PerformClick()
                                                  ' The form closes itself once the dump is done.
                                                  Assert.True(f.IsDisposed)
                                              End Sub)
        Assert.Equal({"Done"}, run.Messages)
        ' A whole-disk dump of a.img is all 8192 sectors, byte for byte.
        Assert.Equal(image, Harness.Output("Dump.bin"))
    End Sub

    <Fact>
    Public Sub DumpsOnePartition()
        Harness.Run({"Save", "OK"}, Sub(f)
                                        f.ListBox1.SelectedIndex = 1
                                        f.RadioButton2.Checked = True
                                        f.ListBox2.SelectedIndex = 1
                                        f.Button1.PerformClick()
                                    End Sub)
        ' Part01.bin holds sectors 6144 to 8191, the second slot's range.
        Assert.Equal(Harness.Sectors(image, 6144, 2048), Harness.Output("Part01.bin"))
    End Sub

    <Fact>
    Public Sub DumpsTheHiddenArea()
        Harness.Run({"Save", "OK"}, Sub(f)
                                        f.ListBox1.SelectedIndex = 1
                                        f.RadioButton3.Checked = True
                                        f.Button1.PerformClick()
                                    End Sub)
        ' Hidden.bin holds sectors 0 to 2047, with the MBR sector included.
        Assert.Equal(Harness.Sectors(image, 0, 2048), Harness.Output("Hidden.bin"))
    End Sub
End Class
