' Runs the built SingleClick.exe under Mono as its users do, with a temp folder of its own
' for the log and a config file written into the folder the program looks in.
Public Class SingleClickTests

    ''' <summary>
    ''' Kept with backslashes because the program logs the config path in this form, and the log
    ''' check in UpdatesTheRevitHelperPathAndLogsEachStep compares against it.
    ''' </summary>
    Private ReadOnly ConfigFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Autodesk\Synergy\"
    ''' <summary>
    ''' A fresh GUID name per test-class instance keeps separate runs from reading or deleting each
    ''' other's config files.
    ''' </summary>
    Private ReadOnly ConfigName As String = "test-" & Guid.NewGuid().ToString() & ".syncfg"
    ''' <summary>
    ''' This is the same folder with forward slashes, so the test's own file calls work on a Unix
    ''' file system.
    ''' </summary>
    Private ReadOnly ConfigPath As String = Path.Combine(ConfigFolder.Replace("\", "/"), ConfigName)

    ''' <summary>
    ''' The second application lets a test check that only the RevitHelper entry is rewritten.
    ''' </summary>
    Private Const TwoApplications As String =
        "<SynHubConfig><Application Name=""Other"" ExecutablePath=""C:\other.exe"" />" &
        "<Application Name=""RevitHelper"" ExecutablePath=""old"" /></SynHubConfig>"

    Private Function RunSingleClick(ParamArray args() As String) As String
        ' Each run gets a new folder, so a log left by an earlier run cannot be read by mistake.
        Dim tempFolder As String = Directory.CreateTempSubdirectory().FullName
        Dim start As New ProcessStartInfo("mono")
        ' The path is relative to the test output folder and points at the Debug build of
        ' SingleClick.
        start.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net48/SingleClick.exe"))
        For Each arg As String In args
            start.ArgumentList.Add(arg)
        Next
        ' This makes Mono map the program's Windows-style paths onto the real files.
        start.Environment("MONO_IOMAP") = "all"
        ' The program writes its log under the temp path, which is why the log is looked for in
        ' tempFolder.
        start.Environment("TMPDIR") = tempFolder
        Using program As Process = Process.Start(start)
            ' The test fails if the program has not exited within 60 seconds.
            Assert.True(program.WaitForExit(60000), "SingleClick did not end")
        End Using
        Dim logFile As String = Path.Combine(tempFolder, "SingleClickMaxRevit.log")
        ' A missing log becomes an empty string, so the content asserts fail with their own
        ' message.
        Dim log As String = If(File.Exists(logFile), File.ReadAllText(logFile), "")
        Directory.Delete(tempFolder, True)
        Return log
    End Function

    ' Writes the config file, runs SingleClick on it with the release, and removes it again;
    ' returns the log and hands back the file's text as the run left it.
    Private Function RunOnConfig(config As String, release As String, ByRef after As String) As String
        Directory.CreateDirectory(Path.GetDirectoryName(ConfigPath))
        File.WriteAllText(ConfigPath, config)
        Try
            Dim log As String = RunSingleClick(ConfigName, release)
            ' The file is read before the Finally block deletes it.
            after = File.ReadAllText(ConfigPath)
            Return log
        Finally
            File.Delete(ConfigPath)
        End Try
    End Function

    <Fact>
    Public Sub UpdatesTheRevitHelperPathAndLogsEachStep()
        Dim after As String = Nothing
        Dim log As String = RunOnConfig(TwoApplications, "2017", after)
        Dim xmldoc As New XmlDocument
        xmldoc.LoadXml(after)

        Assert.EndsWith("Revit Interoperability 2017\RevitHelper\RevitHelperApplication.exe",
                        CType(xmldoc.SelectSingleNode("SynHubConfig/Application[@Name='RevitHelper']"), XmlElement).GetAttribute("ExecutablePath"))
        Assert.Equal("C:\other.exe", CType(xmldoc.SelectSingleNode("SynHubConfig/Application[@Name='Other']"), XmlElement).GetAttribute("ExecutablePath"))
        Dim steps() As String = {"****ARGUMENTS****", "SynCfg File: " & ConfigName, "Release: 2017", "****STATUS****",
                                 "SynCfg Path: " & ConfigFolder & ConfigName, "Revit App XML File Modified", "XML File Compared Successfully"}
        Dim last As Integer = -1
        For Each stepText As String In steps
            ' The search starts just past the previous match, so a step missing or before its
            ' predecessor gives -1 or a smaller index and fails; with last = -1, a missing first
            ' step gives -1 and fails.
            Dim found As Integer = log.IndexOf(stepText, last + 1, StringComparison.Ordinal)
            Assert.True(found > last, "missing or out of order: " & stepText & vbLf & log)
            last = found
        Next
    End Sub

    <Fact>
    Public Sub OneArgumentIsRefusedWithoutHeader()
        Dim log As String = RunSingleClick(ConfigName)

        Assert.Contains("ERROR - Invalid numbers of arguments supplied", log)
        Assert.DoesNotContain("****ARGUMENTS****", log)
    End Sub

    <Fact>
    Public Sub MissingConfigIsReported()
        ' No config is written here, so the unique name cannot exist.
        Dim log As String = RunSingleClick(ConfigName, "2015")

        Assert.Contains("File does not exist, can't update", log)
    End Sub

    <Fact>
    Public Sub ConfigWithoutRevitHelperIsLeftAsItWas()
        Dim config As String = "<SynHubConfig><Application Name=""Other"" ExecutablePath=""C:\other.exe"" /></SynHubConfig>"
        Dim after As String = Nothing
        Dim log As String = RunOnConfig(config, "2015", after)

        Assert.Contains(" - ERROR - ", log)
        Assert.DoesNotContain("Compared Successfully", log)
        ' The file must be unchanged character for character.
        Assert.Equal(config, after)
    End Sub

End Class
