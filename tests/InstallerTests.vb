Imports System.Configuration.Install
Imports Microsoft.Win32

''' <summary>
''' Tests the installer custom action inside a temporary working folder. The constructor makes a
''' unique folder and switches the current directory to it, and Dispose switches back, removes the
''' folder and deletes the registry keys the tests add. RegisterEViews writes a shell script that
''' records its arguments and registers it as the application's local server. Uninstall and
''' OnBeforeInstall can then be seen asking it to drop the extension. Recorded polls for the
''' script's output because the script runs in a separate process.
''' </summary>
Public Class InstallerTests
    Implements IDisposable

    Private Const MarkerFolder As String = "C:\ProgramData\IHS EViews\EViews\EDX\"
    Private Const EViewsClsid As String = "{0E9C5F2A-4B7D-4C1E-9A53-7D2B6C8E1F40}"
    ''' <summary>
    ''' A new Guid for each instance keeps folders apart, since xUnit creates a class instance for
    ''' each test.
    ''' </summary>
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "BrabeLorInstall" & System.Guid.NewGuid().ToString("N"))
    Private ReadOnly previousFolder As String = Environment.CurrentDirectory
    Private ReadOnly marker As String = IO.Path.Combine(folder, MarkerFolder, "BrabeLor.BrabeLorDatabaseManager (Datastream Online Database).txt")
    Private ReadOnly installer As New InstallerCustomAction With {.Context = New InstallContext()}

    Public Sub New()
        IO.Directory.CreateDirectory(folder)
        Environment.CurrentDirectory = folder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = previousFolder
        ' Passing False lets the deletion pass quietly when a test never registered the keys.
        Registry.ClassesRoot.DeleteSubKeyTree("EViews.Application", False)
        Registry.ClassesRoot.DeleteSubKeyTree("CLSID\" & EViewsClsid, False)
        IO.Directory.Delete(folder, True)
    End Sub

    ''' <summary>Registers a stand-in EViews program that records its arguments in a file.</summary>
    Private Function RegisterEViews() As String
        Dim program As String = IO.Path.Combine(folder, "eviews.sh")
        Dim record As String = IO.Path.Combine(folder, "arguments.txt")
        ' The script writes all its arguments to the record file.
        IO.File.WriteAllText(program, "#!/bin/sh" & vbLf & "echo ""$@"" > '" & record & "'" & vbLf)
        ' The script must be executable for a launch through the registered path to run it.
        Process.Start("chmod", "+x " & program).WaitForExit()
        ' The application name maps to the class id, and that id's LocalServer32 value names the
        ' script, so a lookup of the application finds and runs it.
        Registry.ClassesRoot.CreateSubKey("EViews.Application\CLSID").SetValue("", EViewsClsid)
        Registry.ClassesRoot.CreateSubKey("CLSID\" & EViewsClsid & "\LocalServer32").SetValue("", program)
        Return record
    End Function

    <Fact>
    Sub CommitCreatesTheMarkerFile()
        installer.Commit(New Hashtable())
        Assert.True(IO.File.Exists(marker))
    End Sub

    <Fact>
    Sub UninstallRemovesTheMarkerAndAsksEViewsToDropTheExtension()
        Dim record As String = RegisterEViews()
        installer.Commit(New Hashtable())
        installer.Uninstall(New Hashtable())
        Assert.False(IO.File.Exists(marker))
        Assert.Equal("/edxdropsilent BrabeLor.BrabeLorDatabaseManager", Recorded(record))
    End Sub

    ''' <summary>The arguments the stand-in EViews program recorded, once it has run.</summary>
    Private Shared Function Recorded(record As String) As String
        Dim deadline As Date = Now.AddSeconds(10)
        ' AndAlso binds tighter than OrElse, so the loop waits until the file exists and is
        ' non-empty, or until 10 seconds pass.
        Do Until IO.File.Exists(record) AndAlso IO.File.ReadAllText(record) <> "" OrElse Now > deadline
            Thread.Sleep(50)
        Loop
        ' Trim drops the newline that echo adds.
        Return IO.File.ReadAllText(record).Trim()
    End Function

    <Fact>
    Sub BeforeInstallChangesNothingWithoutRegistrationsAndAsksARegisteredEViewsToDrop()
        Dim setup As New BeforeInstall With {.Context = New InstallContext()}
        setup.Run()
        ' With no registry keys, running the step must leave the folder empty.
        Assert.Empty(IO.Directory.GetFileSystemEntries(folder))
        Dim record As String = RegisterEViews()
        setup.Run()
        Assert.Equal("/edxdropsilent BrabeLor.BrabeLorDatabaseManager", Recorded(record))
    End Sub

    ''' <summary>Calls OnBeforeInstall, as an installer does before Install.</summary>
    Private Class BeforeInstall
        Inherits InstallerCustomAction
        Sub Run()
            OnBeforeInstall(New Hashtable())
        End Sub
    End Class

End Class
