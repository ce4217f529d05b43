' Updates a configuration XML file so its RevitHelper application points at a helper executable
' for a given Revit Interoperability release, then reads the file back to confirm the change. The
' load handler drives everything in order: GetSystemOS fills the folder fields, the log path is
' set, and the arguments are parsed. If the arguments are valid and the file exists,
' ModifyRevitApp writes the path and PerformRevitRead checks it. Every step appends a timestamped
' line to a log in the temp folder. The handler ends with End, so the process exits without ever
' showing the form.
Imports System.IO
Imports System.Xml

Public Class SingleClick

    Public OS64 As Boolean
    Public EnvAppData As String
    Public EnvTemp As String
    Public cmdBit As String
    Public cmdSyncfg As String
    Public cmdInstDir As String
    Public cmdRelease As String
    Public SynCfgFile As String
    Dim wFile As StreamWriter
    Dim xLogFile As String

    Private Sub SingleClick_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        GetSystemOS()
        ' This must be set before GetArg, which logs an argument error before CreateLogFile has
        ' written the "Log started" banner.
        xLogFile = EnvTemp & "\SingleClickMaxRevit.log"

        Dim bSuccess As Boolean = Me.GetArg()
        If bSuccess Then

            ' For an argument "a.syncfg" this becomes
            ' "<CommonApplicationData>\Autodesk\Synergy\a.syncfg".
            SynCfgFile = EnvAppData & "\Autodesk\Synergy\" & cmdSyncfg
            CreateLogFile()
            LogHeader()

            If Not My.Computer.FileSystem.FileExists(SynCfgFile) Then
                LogCurTask("File does not exist, can't update")
            Else
                LogCurTask("Syncfg file found, modifying")
                ModifyRevitApp()

                PerformRevitRead()
            End If

        End If

        End

    End Sub

    Private Function GetArg() As Boolean

        ' The array includes the program path, so a length of 3 means exactly two user arguments:
        ' the config file name and the release.
        If System.Environment.GetCommandLineArgs.Length = 3 Then
            Dim args() As String = System.Environment.GetCommandLineArgs()

            'args(0) is Name of Program

            cmdSyncfg = args(1)
            cmdRelease = args(2)
            ' This relative path is appended to the release-specific interoperability folder by
            ' both ModifyRevitApp and PerformRevitRead.
            cmdInstDir = "RevitHelper\RevitHelperApplication.exe"

            Return True
        Else
            LogCurTask("ERROR - Invalid numbers of arguments supplied")
            Return False
        End If

    End Function

    Private Sub ModifyRevitApp()

        Dim COMMON_PROGRAM_FILES As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
        ' For release "R", the full target becomes "<CommonProgramFiles>\Autodesk Shared\Revit
        ' Interoperability R\RevitHelper\RevitHelperApplication.exe".
        COMMON_PROGRAM_FILES = COMMON_PROGRAM_FILES & "\Autodesk Shared\Revit Interoperability " & cmdRelease & "\"

        Dim xmldoc As XmlDocument = New XmlDocument
        ' With no resolver, external DTDs or entities referenced by the file are not fetched.
        xmldoc.XmlResolver = Nothing
        Dim xmlElem As XmlElement
        Dim xmlnode1 As XmlNode

        Try
            xmldoc.Load(SynCfgFile)
            xmlnode1 = xmldoc.SelectSingleNode("SynHubConfig/Application[@Name='RevitHelper']")
            ' If no matching element exists, xmlnode1 is Nothing and SetAttribute throws; the
            ' catch logs it and the file is not saved.
            xmlElem = CType(xmlnode1, XmlElement)
            xmlElem.SetAttribute("ExecutablePath", COMMON_PROGRAM_FILES & cmdInstDir)
            xmldoc.Save(SynCfgFile)

            LogCurTask("Revit App XML File Modified")

        Catch ex As Exception
            LogCurTask("ERROR - " & ex.Message)
        End Try

    End Sub

    Private Sub PerformRevitRead()

        Dim COMMON_PROGRAM_FILES As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
        COMMON_PROGRAM_FILES = COMMON_PROGRAM_FILES & "\Autodesk Shared\Revit Interoperability " & cmdRelease & "\"

        Dim xmldoc As XmlDocument = New XmlDocument
        xmldoc.XmlResolver = Nothing
        Dim xmlElem As XmlElement
        Dim xmlnode1 As XmlNode
        Dim sExecutablePath As String

        Try
            xmldoc.Load(SynCfgFile)
            xmlnode1 = xmldoc.SelectSingleNode("SynHubConfig/Application[@Name='RevitHelper']")
            xmlElem = CType(xmlnode1, XmlElement)
            sExecutablePath = xmlElem.GetAttribute("ExecutablePath")

            ' This is an exact, case-sensitive string match, so the path must be built exactly as
            ' ModifyRevitApp builds it.
            If sExecutablePath = COMMON_PROGRAM_FILES & cmdInstDir Then
                LogCurTask("XML File Compared Successfully")
            Else
                LogCurTask("XML File Compare Error")
            End If

        Catch ex As Exception
            LogCurTask("ERROR - " & ex.Message)

        End Try

    End Sub

    Public Sub GetSystemOS()

        Dim iBit As Integer
        ' IntPtr.Size gives the pointer size of the running process: 4 for 32-bit, 8 for 64-bit;
        ' any other value ends the program.
        iBit = IntPtr.Size()

        OS64 = False
        Select Case iBit
            Case 4
                OS64 = False
            Case 8
                OS64 = True
            Case Else
                End
        End Select

        ' This is the machine-wide application data folder, not a per-user one.
        EnvAppData = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        EnvTemp = My.Computer.FileSystem.SpecialDirectories.Temp

    End Sub

    Private Sub LogHeader()

        LogCurTask("****ARGUMENTS****")
        LogCurTask("Version: " & Application.ProductVersion)
        LogCurTask("Bit: " & cmdBit)
        LogCurTask("SynCfg File: " & cmdSyncfg)
        LogCurTask("Install Dir: " & cmdInstDir)
        LogCurTask("Release: " & cmdRelease)

        LogCurTask("****STATUS****")
        LogCurTask("SynCfg Path: " & SynCfgFile)
        LogCurTask("OS 64bit: " & OS64)

    End Sub

    Public Sub CreateLogFile()
        wFile = My.Computer.FileSystem.OpenTextFileWriter(xLogFile, True, System.Text.Encoding.Default)
        wFile.WriteLine("-----------------------------------")
        wFile.WriteLine("Log started : " & System.DateTime.Now.Date & " - " & Me.GetCurTime)
        wFile.WriteLine("-----------------------------------")
        wFile.Close()
        wFile = Nothing
    End Sub

    Public Sub LogCurTask(ByVal curTask As String)
        ' Opening in append mode and closing on every call means no file handle is held between
        ' log lines.
        wFile = My.Computer.FileSystem.OpenTextFileWriter(xLogFile, True, System.Text.Encoding.Default)
        wFile.Write(Me.GetCurTime)
        wFile.WriteLine(" - " & curTask)
        wFile.Close()
        wFile = Nothing
    End Sub

    Private Function GetCurTime() As String
        ' Parts are not zero-padded, so 9:05 is written as "9:5".
        Return System.DateTime.Now.Hour & ":" & System.DateTime.Now.Minute
    End Function

End Class
