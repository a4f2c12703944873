''' <summary>
''' Runs the version check against a local temp folder given as a file URI update site, whose
''' version.txt is compared with the local version file. When the zip's number is higher and the zip
''' exists, its entries under "VB6 Code/" replace the matching fragments and the local file takes
''' the remote numbers. When the zip is missing, the local file keeps its old number so the next
''' check tries again. Each test calls the check directly, so it finishes before the assertions.
''' </summary>
Public Class UpdateTests
    <Fact>
    Public Sub NewerFragmentZipIsDownloadedAndUnpacked()
        Dim site = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        File.WriteAllText(Path.Combine(site, "version.txt"), "fenrodex=1.0" & vbLf & "vb6code.zip=2")
        Using zip As New ZipFile()
            zip.AddEntry("VB6 Code/Loops/For.vb6", "new")
            zip.Save(Path.Combine(site, "vb6code.zip"))
        End Using
        Dim fragment = Path.Combine(AppSettings.FragmentsFolder, "Loops", "For.vb6")
        Directory.CreateDirectory(Path.GetDirectoryName(fragment))
        File.WriteAllText(fragment, "old")
        File.WriteAllText(AppSettings.LocalVersionFile, "fenrodex=1.0" & vbLf & "vb6code.zip=1")
        ' AbsoluteUri turns the folder path with a trailing slash into a file URI.
        fenrodex.My.MySettings.Default("UpdateSite") = New Uri(site & "/").AbsoluteUri

        Helper.CheckVersionsBackgroundThread()

        Assert.Equal("new", File.ReadAllText(fragment))
        Assert.Equal("fenrodex=1.0" & vbLf & "vb6code.zip=2", File.ReadAllText(AppSettings.LocalVersionFile))
    End Sub

    <Fact>
    Public Sub FailedFragmentDownloadLeavesTheLocalVersionForTheNextCheck()
        Dim site = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        File.WriteAllText(Path.Combine(site, "version.txt"), "fenrodex=1.0" & vbLf & "vb6code.zip=2")
        File.WriteAllText(AppSettings.LocalVersionFile, "fenrodex=1.0" & vbLf & "vb6code.zip=1")
        fenrodex.My.MySettings.Default("UpdateSite") = New Uri(site & "/").AbsoluteUri

        Helper.CheckVersionsBackgroundThread()

        Assert.Equal("fenrodex=1.0" & vbLf & "vb6code.zip=1", File.ReadAllText(AppSettings.LocalVersionFile))
    End Sub
End Class
