Imports System.IO
Imports System.Reflection
Imports Ionic.Zip
Imports PELLAREL
Imports Xunit

' The update step that OnStartup runs, through PELLARELReporterInit's own private members.
Public Class UpdateTests

    ''' <summary>
    ''' GetMethod matches the name case-sensitively among non-public Shared methods and returns
    ''' Nothing when none matches, which makes Invoke throw; Nothing is passed as the instance
    ''' because the methods are Shared.
    ''' </summary>
    Private Shared Function CallPrivate(ByVal name As String, ParamArray args As Object()) As Object
        Return GetType(PELLARELReporterInit).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args)
    End Function

    <Fact>
    Public Sub UnzipFileExtractsIntoTheFolderAndOverwrites()
        ' A fresh random temp folder already holding sub/a.txt with "old" makes the test check
        ' both extraction into a subfolder and overwriting of an existing file.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        File.WriteAllText(Path.Combine(folder, "sub", "a.txt"), "old")
        Dim zipPath As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".zip")
        Using zip As New ZipFile()
            zip.AddEntry("sub/a.txt", "new")
            zip.Save(zipPath)
        End Using

        ' The zip entry "sub/a.txt" must land at folder\sub\a.txt, and the returned value must
        ' convert to True.
        Assert.True(CBool(CallPrivate("unzipfile", folder, zipPath)))
        Assert.Equal("new", File.ReadAllText(Path.Combine(folder, "sub", "a.txt")))
    End Sub

    <Fact>
    Public Sub ReadRegGivesTheDefaultThenWhatSaveRegSaved()
        ' The fourth argument is the default; the test expects it back for section Update, key
        ' Status before SaveReg stores "True" there.
        Assert.Equal("none", CallPrivate("ReadReg", False, "Update", "Status", "none"))
        CallPrivate("SaveReg", False, "Update", "Status", "True")
        Assert.Equal("True", CallPrivate("ReadReg", False, "Update", "Status", "none"))
    End Sub

End Class
