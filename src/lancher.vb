' Launches a desktop application by first copying its installed program file into a per-version
' folder under local application data, then starting that copy. The install, data-source and
' version paths come from HKLM registry values. Main picks the application type from the first
' command-line argument, builds a DbFileManager, and calls ensure_application, ensure_data_file
' and start_application in that order, because start_application runs the copy that
' ensure_application places. Database-related failures are raised as ApplicationException with
' user-facing text in Data("why"), which Main shows in a message box.
Imports Microsoft.Win32
Imports System.Collections.ObjectModel

' Exceptions with database-related issues will be of type ApplicationException.

Public Class DbFileManager

    Private Declare Function GetDesktopWindow Lib "user32" () As System.IntPtr

    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As IntPtr, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Private Const SW_SHOWNORMAL As Long = 1
    Private Const SW_SHOWMAXIMIZED As Long = 3
    Private Const SW_SHOWDEFAULT As Long = 10


    ''' <summary>
    ''' Percent-encoded CR LF, the form a line break takes inside a mail link.
    ''' </summary>
    Const mailNewLine = "%0D%0A"

    ''' <summary>
    ''' In VB.NET, a single As clause after a comma-separated list gives every name in the list the
    ''' String type.
    ''' </summary>
    Public prog_dir, app_data_dir, db_source_dir, user_data_dir, documents_dir, version As String

    ''' <summary>
    ''' An empty argument means "use the registry value", so callers can override any of the three
    ''' paths individually. If the base key is missing, it throws before any field is set.
    ''' </summary>
    Public Sub New(Optional ByVal prog_dir As String = "", Optional ByVal db_source_dir As String = "", _
                   Optional ByVal version As String = "")
        Dim key As RegistryKey
        key = Registry.LocalMachine.OpenSubKey("Software\OpenTTM")
        If IsNothing(key) Then
            Dim e As ApplicationException = New ApplicationException()
            e.Data("why") = "There was a problem during the installation (no registry keys were found"
            Throw e
        End If
        If prog_dir = "" Then
            Me.prog_dir = key.GetValue("InstallPath")
        Else
            Me.prog_dir = prog_dir
        End If
        If db_source_dir = "" Then
            Me.db_source_dir = key.GetValue("DbSourcePath")
        Else
            Me.db_source_dir = db_source_dir
        End If
        If version = "" Then
            Me.version = key.GetValue("Version")
        Else
            Me.version = version
        End If
        key.Close()

        ' With version "2.1", the folder is <LocalApplicationData>\OpenTTM\2.1, so each installed
        ' version gets its own copy of the program.
        user_data_dir = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & _
            "\OpenTTM\" & Me.version
        documents_dir = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

        ' The folder must exist before ensure_application copies into it.
        If Not My.Computer.FileSystem.DirectoryExists(user_data_dir) Then
            My.Computer.FileSystem.CreateDirectory(user_data_dir)
        End If
    End Sub


    ''' <summary>
    ''' Looks up the value named by app under the AppPath subkey, for example the value "agility".
    ''' </summary>
    Public Function app_src_path(ByVal app As String) As String
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\OpenTTM\AppPath")
        Dim path As String = key.GetValue(app)
        key.Close()
        app_src_path = path
    End Function

    ''' <summary>
    ''' Only the file name of the source is kept. A source at C:\X\Agility.exe maps to
    ''' user_data_dir\Agility.exe, which is the same path ensure_application builds, so
    ''' start_application runs the file that was copied.
    ''' </summary>
    Public Function app_dst_path(ByVal app As String) As String
        Dim fi As System.IO.FileInfo
        fi = My.Computer.FileSystem.GetFileInfo(app_src_path(app))
        Return Me.user_data_dir & "\" & fi.Name
    End Function

    Public Function data_src_path(ByVal app As String) As String
        Dim key As RegistryKey
        key = Registry.LocalMachine.OpenSubKey("Software\OpenTTM\AppDataPath")
        Dim path As String = key.GetValue(app)
        key.Close()
        Return path
    End Function

    ''' <summary>
    ''' Same mapping as app_dst_path, but it uses the data-source registry value and puts the file
    ''' in Documents.
    ''' </summary>
    Public Function data_dst_path(ByVal app As String) As String
        Dim fi As System.IO.FileInfo
        fi = My.Computer.FileSystem.GetFileInfo(data_src_path(app))
        Return Me.documents_dir & "\" & fi.Name
    End Function

    ''' <summary>
    ''' Returns True or throws, never False. It throws if the type has no registry entry or its
    ''' source file is missing.
    ''' </summary>
    Public Function ensure_application(ByVal app As String) As Boolean

        Dim srcPath As String = Me.app_src_path(app)

        If srcPath = "" Then
            Dim e As ApplicationException = New ApplicationException()
            e.Data("why") = "The application type """ & app & """ does not appear to be installed"
            Throw e
        End If

        If Not My.Computer.FileSystem.FileExists(srcPath) Then
            Dim e As ApplicationException = New ApplicationException()
            e.Data("why") = "We could not find the following path for the database: " & srcPath & "." & vbCrLf & vbCrLf & _
                "This should not have happened; there may have been an error during the installation."
            Throw e
        End If

        Dim fi As System.IO.FileInfo
        fi = My.Computer.FileSystem.GetFileInfo(srcPath)

        ' Copy the program (exe or library).
        '
        ' We copy the db if we can't find it or if the src appears newer.

        Dim dstPath As String = Me.user_data_dir & "\" & fi.Name

        Dim needToCopy As Boolean = False
        ' This stays False when the destination is absent, so a fresh copy never overwrites
        ' anything.
        Dim needOverWrite As Boolean

        If Not My.Computer.FileSystem.FileExists(dstPath) Then
            needToCopy = True
        Else
            Dim fi_dst As System.IO.FileInfo
            fi_dst = My.Computer.FileSystem.GetFileInfo(dstPath)
            ' The copy happens only if the source is strictly newer. Equal timestamps leave the
            ' existing copy in place, and an installed upgrade replaces it.
            If fi.LastWriteTime > fi_dst.LastWriteTime Then
                needToCopy = True
                needOverWrite = True
            End If
        End If

        If needToCopy Then
            My.Computer.FileSystem.CopyFile(srcPath, dstPath, needOverWrite)
            System.Console.WriteLine("copying " & srcPath & " " & dstPath)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Maps the argument to a type name and an org string. Any value outside the six cases leaves
    ''' type empty and triggers the exception below.
    ''' </summary>
    Public Sub ensure_data_file(ByVal app As String)
        Dim org As String = ""
        Dim type As String = ""

        Select Case app
            Case "agility"
                type = "Agility"
                org = "AKC"
            Case "obedience"
                type = "Obedience"
                org = "AKC"
            Case "ckc-agility"
                type = "Agility"
                org = "CKC"
            Case "ckc-obedience"
                type = "Obedience"
                org = "CKC"
            Case "herding"
                type = "Herding"
                org = "AKC"
            Case "conformation"
                type = "Conformation"
                org = "AKC"
        End Select

        If type = "" Then
            Dim e As ApplicationException = New ApplicationException()
            e.Data("why") = "We could not determine the application type from the argument provided:" & vbCrLf & "     " & app & vbCrLf
            Throw e
        End If

        ' The folder is named from both strings, so each type and org pair has its own data folder
        ' in Documents.
        Dim data_dir As String = Me.documents_dir & "\Total Trial Management\" & type & " Trial Management - " & org

        Dim data_file, data_file_conf As String
        ' For "herding", the file name uses the first letter of the type, giving HTTMData.mdb. The
        ' ini file name is org & "Herdingloc.ini".
        data_file = data_dir & "\" & Left(type, 1) & "TTMData.mdb"
        data_file_conf = data_dir & "\" & org & type & "loc.ini"

        ' An existing data file is never replaced, so user data survives relaunches and upgrades.
        ' Only a missing file is seeded from the registry's data source.
        If Not My.Computer.FileSystem.FileExists(data_file) Then
            My.Computer.FileSystem.CopyFile(Me.data_src_path(app), _
                data_file)
        End If

        If Not My.Computer.FileSystem.FileExists(data_file_conf) Then
            ' The ini holds just the full data-file path and a CR LF, written in ASCII, replacing
            ' any content (append False). It is written only when absent, so a user-edited path is
            ' kept.
            My.Computer.FileSystem.WriteAllText(data_file_conf, data_file & vbCrLf, False, System.Text.Encoding.ASCII)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the destination path rather than taking it from ensure_application. Any
    ''' Process.Start failure is rewrapped so Main shows it with the path that was tried.
    ''' </summary>
    Public Sub start_application(ByVal app As String)
        Dim desktop As IntPtr

        desktop = GetDesktopWindow()

        Dim dstPath As String = Me.app_dst_path(app)

        Try
            Process.Start(dstPath)
        Catch ex As Exception
            Dim e As ApplicationException = New ApplicationException()
            e.Data("why") = "The database application could not be started." & vbCrLf & vbCrLf & _
            "The data file we tried to load was """ & dstPath & """." & vbCrLf & vbCrLf & _
            "The system raised the following error:" & vbCrLf & vbCrLf & ex.ToString()
            Throw e
        End Try
    End Sub

End Class


Module lancher

    ' This launcher option allows upgrades of the app.
    ' Also, the db does not actuall need to be in Program Files in order
    ' for the app to run properly.
    ' And, if the db file moves but the app (lancher) doesn't know about the
    ' move, it is quite easy for the user to configure the lancher (registry)
    ' to know where the db is.

    Sub Main()

        ' Only the first argument is used. It selects both the program and the data file, and it
        ' falls back to "agility" when no argument is given.
        Dim list As ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
        Dim app As String
        If list.Count > 0 Then
            app = list.Item(0)
        Else
            app = "agility"
            Console.WriteLine("Defaulting to {0}", app)
        End If

        ' depending on ths trial type we load the right program
        ' and specilize the database

        Dim crash_msg As String
        ' The text appended to every error dialog, asking the user to copy the message and send it
        ' to support.
        crash_msg = vbCr & vbLf & vbCr & vbLf & "Please email a copy of this error message to support@trialsoft.example. Press Control-C to " & _
                           vbCr & vbLf & "copy the text, bring up a new email message in your mail client, and paste the text into the message body."

        ' The constructor is inside the Try, so a missing registry key reaches the
        ' ApplicationException handler too.
        Try
            Dim dbm As DbFileManager = New DbFileManager()
            dbm.ensure_application(app)
            dbm.ensure_data_file(app)
            dbm.start_application(app)
        Catch ex As ApplicationException
            MsgBox("The OpenTTM application could not start due to an error: " & vbCr & vbLf & _
                   ex.Data("why") & _
                   crash_msg, _
                   MsgBoxStyle.OkOnly, _
                   "Application error")
        Catch ex As Exception
            Console.WriteLine("caught it")
            MsgBox(ex.ToString() & _
                   crash_msg, _
                   MsgBoxStyle.OkOnly, _
                   "Error on startup")
        End Try
    End Sub


End Module
