' Installer custom action run by the setup engine. Before installing, it reads an earlier COM
' registration's codebase from the registry and runs RegAsm /unregister on it, in the 64-bit
' framework as well when a Program Files (x86) folder exists. It then looks up the host
' application's executable through its ProgID and CLSID and launches it with a switch naming the
' database manager. Commit creates an empty marker file in the host's EDX folder, and Uninstall
' deletes that file and repeats the host call. The registry helpers return Nothing when a key is
' missing, and they log errors to the install context instead of throwing.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Diagnostics

''' <summary>
''' RunInstaller(True) lets installer tools find and create this class by reflection.
''' </summary>
<RunInstaller(True)>
Public Class InstallerCustomAction
    Inherits Installer
    ''' <summary>
    ''' Created in InitializeComponent and released in Dispose.
    ''' </summary>
    Private components As IContainer


    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            ' The container is released only on an explicit dispose, and Finally makes sure the
            ' base disposal still runs if that throws.
            If disposing AndAlso (components IsNot Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Public Sub New()
        ' This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Any cleanup to do before starting the install?
    ''' This was tested on vs 2012, and other versions may behave differently
    ''' </summary>
    ''' <param name="stateSaver"></param>
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand)>
    Protected Overrides Sub OnBeforeInstall(stateSaver As System.Collections.IDictionary)

        ' The base call comes first so BeforeInstall handlers run before the cleanup below.
        MyBase.OnBeforeInstall(stateSaver)

        ' this is the clsid of the com created by vs2012 from our dsedx50.dll -- this will - and should -- change with each compilation
        Dim dsedx50CLSID = "{18280368-C2BC-4FA5-8F84-B2D9CB17FCF6}"

        ' Unregister the old assembly

        ' first, look for the codebase reference
        Try
            If Not dsedx50CLSID Is Nothing Then

                Dim dsedx50AssemblyCodeBase As String = GetDSEDX50Assembly(dsedx50CLSID)
                If Not dsedx50AssemblyCodeBase Is Nothing Then

                    ' assemble the regasm command line
                    Dim regAsm32 = Path.Combine("C:\\Windows\\Microsoft.NET\\Framework\\v4.0.30319\\", "RegAsm.exe")
                    ' Both paths are fixed to the v4.0.30319 framework folders, and COM
                    ' registration is kept separately for 32-bit and 64-bit processes.
                    Dim regAsm64 = Path.Combine("C:\\Windows\\Microsoft.NET\\Framework64\\v4.0.30319\\", "RegAsm.exe")
                    ' first, take the file:/// off the codebase
                    dsedx50AssemblyCodeBase = dsedx50AssemblyCodeBase.Replace("file:///", "")
                    Dim fileNameArgument = String.Format("""{0}"" /unregister", dsedx50AssemblyCodeBase)

                    ' use regasm to remove the dsedx50.dll from the registry
                    Process.Start(regAsm32, fileNameArgument)

                    ' if we have a 64 bit system, execute the 64-bit regasm as well
                    If Directory.Exists("C:\\Program Files (x86)") Then
                        ' Process.Start does not wait, so each RegAsm run finishes in the
                        ' background while setup continues.
                        Process.Start(regAsm64, fileNameArgument)
                    End If

                End If

            End If
        Catch ex As Exception
            ' The error is only logged, so a failure here still lets the host cleanup and the
            ' install proceed.
            Context.LogMessage("Error: " & ex.Message)
        End Try

        ' unregister edx database from eviews
        Try
            ' Two lookups give ProgID → CLSID → LocalServer32 executable, and a Nothing at either
            ' step skips the launch.
            Dim eviewsClsid As String = GetEviewsCLSID()
            If Not eviewsClsid Is Nothing Then
                Dim eviewsExecutable As String = GetEviewsExecutable(eviewsClsid)
                If Not eviewsExecutable Is Nothing Then
                    Dim fileNameArgument = "/edxdropsilent BrabeLor.BrabeLorDatabaseManager"
                    ' The host is started without waiting for it to exit.
                    Process.Start(eviewsExecutable, fileNameArgument)
                End If
            End If
        Catch ex As Exception
            Context.LogMessage("Error: " & ex.Message)
        End Try

    End Sub

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand)>
    Public Overrides Sub Install(stateSaver As System.Collections.IDictionary)
        ' No work is added beyond the base installation.
        MyBase.Install(stateSaver)

    End Sub

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand)>
    Protected Overrides Sub OnCommitting(savedState As IDictionary)
        MyBase.OnCommitting(savedState)
    End Sub

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand)>
    Public Overrides Sub Commit(savedState As IDictionary)
        ' The marker is written only after the base commit succeeds, so a rollback never leaves it
        ' behind.
        MyBase.Commit(savedState)

        ' create a fake file so that eviews loads our com - without this, the com gets installed globally but is silently not loaded by EViews

        Dim datafile = "BrabeLor.BrabeLorDatabaseManager (Datastream Online Database).txt"
        Dim filepath = "C:\ProgramData\IHS EViews\EViews\EDX\"
        ' CreateDirectory also creates any missing parent folders.
        If Not Directory.Exists(filepath) Then Directory.CreateDirectory(filepath)
        ' CreateText creates the file, or truncates it to zero length if it exists, and Close
        ' releases the handle straight away so the file is not left locked.
        Dim f = System.IO.File.CreateText(Path.Combine(filepath, datafile))
        f.Close()


    End Sub


    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand)>
    Public Overrides Sub Rollback(savedState As IDictionary)
        MyBase.Rollback(savedState)

    End Sub

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand)>
    Public Overrides Sub Uninstall(savedState As IDictionary)
        MyBase.Uninstall(savedState)

        ' remove our fake file
        Dim datafile = "BrabeLor.BrabeLorDatabaseManager (Datastream Online Database).txt"
        Dim filepath = "C:\ProgramData\IHS EViews\EViews\EDX\"
        ' This deletion sits outside any Try, so an I/O error here propagates to the installer,
        ' unlike the host call below.
        If System.IO.File.Exists(Path.Combine(filepath, datafile)) Then
            System.IO.File.Delete(Path.Combine(filepath, datafile))
        End If

        ' try to remove our com from eviews
        ' unregister edx database from eviews
        Try
            ' The same sequence as in OnBeforeInstall, so the host drops the manager on uninstall
            ' too.
            Dim eviewsClsid As String = GetEviewsCLSID()
            If Not eviewsClsid Is Nothing Then
                Dim eviewsExecutable As String = GetEviewsExecutable(eviewsClsid)
                If Not eviewsExecutable Is Nothing Then
                    Dim fileNameArgument = "/edxdropsilent BrabeLor.BrabeLorDatabaseManager"
                    Process.Start(eviewsExecutable, fileNameArgument)
                End If
            End If
        Catch ex As Exception
            Context.LogMessage("Error: " & ex.Message)
        End Try

    End Sub

    Friend Function GetEviewsCLSID() As String

        ' Nothing is the "not found" result that callers test for.
        Dim eviewsClsid As String = Nothing
        Try
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.ClassesRoot, RegistryView.Default)
                Using subKey As RegistryKey = baseKey.OpenSubKey("EViews.Application\CLSID")
                    If Not subKey Is Nothing Then
                        ' With String.Empty as the default, a key lacking a default value yields
                        ' "" rather than Nothing.
                        eviewsClsid = subKey.GetValue("", String.Empty).ToString()
                    End If
                End Using
            End Using
        Catch ex As Exception
            Context.LogMessage(ex.Message)
        End Try

        Return eviewsClsid

    End Function


    Friend Function GetEviewsExecutable(eviewsCLSID As String) As String

        ' Nothing means the key is missing or the read failed.
        Dim eviewsExecutable As String = Nothing
        Try
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.ClassesRoot, RegistryView.Default)
                ' The default value of LocalServer32 holds the path of the out-of-process server
                ' executable.
                Using subKey As RegistryKey = baseKey.OpenSubKey(String.Format("CLSID\{0}\LocalServer32", eviewsCLSID))
                    If Not subKey Is Nothing Then
                        eviewsExecutable = subKey.GetValue("", String.Empty).ToString()
                    End If
                End Using
            End Using
        Catch ex As Exception
            Context.LogMessage(ex.Message)
        End Try

        Return eviewsExecutable

    End Function

    Friend Function GetDSEDX50Assembly(dsedx50CLSID As String) As String

        ' Nothing means the key is missing or the read failed, and an existing key without
        ' Codebase gives "".
        Dim dsedx50AssemblyCodeBase As String = Nothing
        Try
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.ClassesRoot, RegistryView.Default)
                Using subKey As RegistryKey = baseKey.OpenSubKey(String.Format("CLSID\{0}\InProcServer32\5.0.0.0", dsedx50CLSID))
                    If Not subKey Is Nothing Then
                        ' Codebase is the named value RegAsm writes under the version subkey when
                        ' it registers by file location.
                        dsedx50AssemblyCodeBase = subKey.GetValue("Codebase", String.Empty).ToString()
                    End If
                End Using
            End Using
        Catch ex As Exception
            Context.LogMessage(ex.Message)
        End Try

        Return dsedx50AssemblyCodeBase

    End Function

End Class
