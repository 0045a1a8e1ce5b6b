' Sets up and starts a tool that either syncs data with a web service or opens a settings form,
' plus shared file and logging helpers. Main builds the root path, reads every setting from an INI
' file next to the executable into the module's public fields, opens the shared database
' connection, and then picks a mode from the first command-line argument. The settings must be
' loaded before the connection is opened, because the connection string is built from
' strFileArchivio. Failures in Main, and other errors reported through WriteError, are appended to
' a log file named after the assembly in the startup folder.
Imports System
Imports System.Runtime
Imports System.Security.Permissions
Imports System.Data.OleDb

Module Modulo_Funzioni
    ''' <summary>
    ''' Always ends in exactly one backslash once Main has run, so file names can be appended
    ''' directly.
    ''' </summary>
    Public NPATH_RADICE As String
    Public NFILE_INI As String
    Public strPathAttach As String
    Public strUserID As String
    Public strPassword As String
    Public strFileArchivio As String
    Public strUrlWebService As String
    ''' <summary>
    ''' False only when the INI value is "N" in any letter case; empty, missing or any other value
    ''' gives True.
    ''' </summary>
    Public blnCancellaImportati As Boolean
    Private fileIOPerm1 As FileIOPermission

    Public defaultListener As New DefaultTraceListener


    Public Function getGuid() As String
        ' Gives the 36-character hyphenated form in upper case, so values compare consistently as
        ' text.
        Return UCase(Guid.NewGuid().ToString())
    End Function

    ''' <summary>
    ''' Overwrites any existing file; on failure it returns False and puts the exception message in
    ''' ErrInfo instead of throwing.
    ''' </summary>
    Public Function SaveTextToFile(ByVal strData As String, ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As Boolean
        Dim bAns As Boolean = False
        Dim objWriter As System.IO.StreamWriter
        Try
            objWriter = New System.IO.StreamWriter(FullPath)
            objWriter.Write(strData)
            objWriter.Close()
            bAns = True
        Catch Ex As Exception
            ErrInfo = Ex.Message
        End Try
        Return bAns
    End Function

    ''' <summary>
    ''' Appends an entry to a log file named after the executing assembly with ".log", in the
    ''' startup folder; if logging itself fails, it prints the error and blocks until Enter is
    ''' pressed.
    ''' </summary>
    Public Sub WriteError(ByVal ex As Exception, ByVal errTitle As String, ByVal procedureName As String)
        Try
            Dim SWFileLog As System.IO.StreamWriter
            Dim strFilePath As String
            Console.WriteLine("Registrazione errore in corso...")
            strFilePath = IO.Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly().CodeBase) & ".log"
            '-- APPEND se il file esiste, CREA un nuovo file se il file non esiste
            SWFileLog = New System.IO.StreamWriter(System.Windows.Forms.Application.StartupPath & "\" & strFilePath, True)
            SWFileLog.WriteLine("")
            SWFileLog.WriteLine("-------------------------------------------------------------------")
            SWFileLog.WriteLine("Date: " & Now.ToString())
            SWFileLog.WriteLine("-------------------------------------------------------------------")
            ' A Nothing title is skipped, which lets Main log with just the message and procedure
            ' name.
            If errTitle IsNot Nothing Then
                SWFileLog.WriteLine(errTitle)
            End If
            SWFileLog.WriteLine("Error: " & ex.Message)
            SWFileLog.WriteLine("Procedura: " & procedureName)
            Console.WriteLine("Error: " & ex.Message)

            SWFileLog.Flush()
            SWFileLog.Close()
        Catch ex1 As Exception
            Console.WriteLine("Error in WriteError: " & ex1.Message)
            Console.ReadLine()
        End Try
    End Sub

    Public Function SaveBinaryToFile(ByVal byteData() As Byte, ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As Boolean
        Dim bAns As Boolean
        Dim objFile As System.IO.FileStream
        Try
            ' FileMode.Create truncates an existing file, so the bytes replace its previous
            ' contents.
            objFile = New System.IO.FileStream(FullPath, IO.FileMode.Create)
            objFile.Write(byteData, 0, byteData.Length)
            objFile.Close()
            bAns = True
        Catch Ex As Exception
            ErrInfo = Ex.Message
        End Try
        Return bAns
    End Function

    ''' <summary>
    ''' If opening fails, byteData is never assigned, so the caller gets Nothing and must check
    ''' ErrInfo.
    ''' </summary>
    Public Function ReadFileToBinary(ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As Byte()
        Dim objFile As System.IO.FileStream
        Dim nSize As Integer
        Dim byteData() As Byte

        Try
            objFile = New System.IO.FileStream(FullPath, IO.FileMode.Open)
            ' The file length is narrowed to Integer, and the whole file is read with a single
            ' Read call.
            nSize = objFile.Length
            ReDim byteData(nSize - 1)
            objFile.Read(byteData, 0, nSize)
            objFile.Close()
        Catch Ex As Exception
            ErrInfo = Ex.Message
        End Try
        Return byteData
    End Function

    Public Function App_Path() As String
        'CONTROLLA ROOT DI RICERCA
        Dim p As String
        Dim myAsm As Reflection.Assembly

        ' Uses the assembly that called this function, not this module's own.
        myAsm = Reflection.Assembly.GetCallingAssembly()
        p = myAsm.GetName.CodeBase
        p = IO.Path.GetDirectoryName(p)
        If Mid(UCase(p), 1, 6) = "FILE:\" Then
            p = Mid(p, 7)
        End If
        Return p & "\"
    End Function

#Region " Main "

    <STAThread()> _
    Public Sub Main(ByVal CommandLine() As String)
        Try
            Dim ModOp As String
            defaultListener = New DefaultTraceListener()
            Debug.Listeners.Add(defaultListener)

            Console.WriteLine("Avvio del programma...")
            ' Strips a trailing backslash if present, so both "C:\App\" and "C:\App" become
            ' "C:\App\" after the next append.
            If System.Windows.Forms.Application.StartupPath.Substring(System.Windows.Forms.Application.StartupPath.Length - 1) = "\" Then
                NPATH_RADICE = System.Windows.Forms.Application.StartupPath.Substring(0, System.Windows.Forms.Application.StartupPath.Length - 1)
            Else
                NPATH_RADICE = System.Windows.Forms.Application.StartupPath
            End If
            NPATH_RADICE &= "\"
            Console.WriteLine("Eseguibile in: " & NPATH_RADICE)

            Console.WriteLine("Creazione dei permessi sui files della cartella: " & NPATH_RADICE)
            fileIOPerm1 = New FileIOPermission(FileIOPermissionAccess.AllAccess, NPATH_RADICE)
            fileIOPerm1.AllFiles = FileIOPermissionAccess.AllAccess
            fileIOPerm1.Assert()
            Console.WriteLine("AllLocalFiles access = " & fileIOPerm1.AllLocalFiles.ToString)

            ' Percorso del file .ini.
            NFILE_INI = NPATH_RADICE & "WebServiceLorviro.ini"
            Console.WriteLine("File ini in: " & NFILE_INI)
            'ESTRAE PARAMETRI DAL FILE DI INIZIALIZZAZIONE
            strFileArchivio = FileIni.Read("PARAMETRI", "FILEARCHIVIO", NFILE_INI)
            Console.WriteLine("strFileArchivio: " & strFileArchivio)
            strPathAttach = FileIni.Read("PARAMETRI", "PATHATTACH", NFILE_INI)
            Console.WriteLine("strPathAttach: " & strPathAttach)
            strUserID = FileIni.Read("PARAMETRI", "USERID", NFILE_INI)
            Console.WriteLine("strUserID: " & strUserID)
            strPassword = FileIni.Read("PARAMETRI", "PASSWORD", NFILE_INI)
            ' The password value is masked in the console output.
            Console.WriteLine("strPassword: " & "??????")
            ' Where the assignments service is reached; empty keeps the proxy's default address.
            strUrlWebService = FileIni.Read("PARAMETRI", "URLWEBSERVICE", NFILE_INI)
            Console.WriteLine("strUrlWebService: " & strUrlWebService)

            'CANCELLAIMPORTATI
            blnCancellaImportati = IIf(UCase(FileIni.Read("PARAMETRI", "CANCELLAIMPORTATI", NFILE_INI)) = "N", False, True)

            Console.WriteLine("")
            Console.WriteLine("Apertura connessione DB...")
            ' Without an open connection neither mode can work, so the program stops here;
            ' Open_cnGLob has already logged the reason.
            If Not (Modulo_SQL.Open_cnGLob()) Then
                Exit Sub
            End If
            Console.WriteLine("Connessione DB OK")

            ' With no arguments ModOp stays Nothing and falls to the form; upper-casing lets "/r"
            ' and "/i" work too.
            If (CommandLine.Length > 0) Then ModOp = UCase(CommandLine(0))
            Select Case ModOp
                Case "/R"       'RISPONDI
                    WebService.Scarica("A")
                Case "/I"       'INVIA
                    WebService.Carica()
                Case Else   'NELLE ALTRE SITUAZIONI MOSTRA GUI
                    Dim ff As New Form1
                    ff.txtUserID.Text = strUserID
                    ff.txtPassword.Text = strPassword
                    ff.txtFileArchivio.Text = strFileArchivio
                    ff.txtPathAttach.Text = strPathAttach
                    ' The form is shown modally, so execution reaches the shutdown below only
                    ' after it closes.
                    ff.ShowDialog()
            End Select

            cnGlob = Nothing
            End
        Catch ex As Exception
            WriteError(ex, Nothing, "Main()")
        End Try
    End Sub

#End Region

End Module
