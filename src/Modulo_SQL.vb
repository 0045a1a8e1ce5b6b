' Holds the single OLE DB connection to the Jet database file named in the settings, along with
' helpers that run statements and queries on it. Main must call Open_cnGLob before ExecuteSQL or
' LeggiRecordset is used, since both rely on cnGlob being open. cp_ToStr turns values into Jet SQL
' literals for queries built by string concatenation.
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient

Module Modulo_SQL
    ''' <summary>
    ''' Shared by every query in the program; it is opened once and set to Nothing by Main before
    ''' exit.
    ''' </summary>
    Public cnGlob As OleDbConnection

    Public Function Open_cnGLob() As Boolean
        Try
            cnGlob = New OleDb.OleDbConnection

            'OPEN CONNECTION
            cnGlob.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                                     "Data Source=" & _
                                     strFileArchivio & ";"

            cnGlob.Open()
            ' After a second open attempt, any state other than Open still returns True here.
            If cnGlob.State <> ConnectionState.Open Then cnGlob.Open()
            Return True
        Catch ex As Exception
            ' Writes the same log layout as WriteError, then waits for Enter so a console user can
            ' read the error before Main exits on False.
            Dim strFilePath As String
            Dim SWFileLog As StreamWriter
            strFilePath = Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly().CodeBase) & ".log"
            '-- APPEND se il file esiste, CREA un nuovo file se il file non esiste
            SWFileLog = New StreamWriter(Application.StartupPath & "\" & strFilePath, True)
            SWFileLog.WriteLine("")
            SWFileLog.WriteLine("-------------------------------------------------------------------")
            SWFileLog.WriteLine("Date: " & Now.ToString())
            SWFileLog.WriteLine("-------------------------------------------------------------------")
            SWFileLog.WriteLine("Error: " & ex.Message)
            SWFileLog.WriteLine("Procedura: Modulo_SQL.Open_cnGLob()")
            Console.WriteLine("Error: " & ex.Message)

            SWFileLog.Flush()
            SWFileLog.Close()
            Console.ReadLine()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parameters are positional and unnamed, so the order of valori must match the order of the ?
    ''' markers in sQuery.
    ''' </summary>
    Public Function ExecuteSQL(ByVal sQuery As String, ByVal ParamArray valori() As Object) As Boolean
        Dim cm As OleDbCommand
        Try
            cm = New OleDbCommand(sQuery)
            cm.Connection = cnGlob
            ' Each value fills the next ? of the statement, in order.
            For Each valore As Object In valori
                cm.Parameters.AddWithValue("", valore)
            Next
            cm.ExecuteNonQuery()
        Catch sqlEx As SqlException
            ' Only SqlException is caught here; errors raised by the OLE DB provider reach the
            ' caller.
            MsgBox(sqlEx.Message)
        Finally
            cm = Nothing
        End Try
        Return True
    End Function


    '---------------------------------------------------------
    Public Function cp_ToStr(ByVal T As String, ByVal var As Object) As String

        Select Case T
            Case "T"            'STRINGA
                Dim csTemp As String = var
                ' Quotes are doubled so the text stays one literal, e.g. O'Neil becomes 'O''Neil'.
                cp_ToStr = "'" & Replace(csTemp, "'", "''") & "'"
            Case "L"            'LOGICO
                ' Jet stores True as -1, so true becomes -1 and false 0.
                cp_ToStr = IIf(var, -1, 0)
            Case "D"            'DATETIME
                If Not IsDate(var) Then
                    cp_ToStr = "NULL"
                Else
                    ' A midnight time is left out, giving "#MM/dd/yyyy#"; otherwise hours and
                    ' minutes are appended inside the # delimiters.
                    If Format(var, "HH:mm") <> "00:00" Then
                        cp_ToStr = "#" & Format(var, "MM/dd/yyyy") & " " & Format(var, "HH:mm") & "#"
                    Else
                        cp_ToStr = "#" & Format(var, "MM/dd/yyyy") & "#"
                    End If
                End If
            Case "N"            'NUMERICO
                If CStr(var) = "" Then var = "0"
                ' An empty value becomes 0; the pattern has no decimal places and no digit
                ' grouping.
                cp_ToStr = Format(var, "###########0")
            Case "V"            'VALUTA
                If CStr(var) = "" Then var = "0"
                If Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator <> "." Then
                    ' SQL needs "." as the decimal point, so in a culture using "," the value
                    ' "12,50" becomes "12.50".
                    cp_ToStr = Trim(Replace(var, Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, "."))
                Else
                    cp_ToStr = Trim(var)
                End If
            Case Else
                cp_ToStr = var
        End Select

    End Function

    '----------------------------------------------------------------------
    Public Function LeggiRecordset(ByVal sQuery As String) As DataSet
        Dim da As New OleDbDataAdapter(sQuery, cnGlob)
        Dim ds As New DataSet
        Try
            da.Fill(ds)
            LeggiRecordset = ds
        Catch ex As Exception
            MsgBox(ex.Message)
            LeggiRecordset = Nothing
        End Try
    End Function
End Module
