#Region "Imports"
Imports System.Data.Odbc
Imports System.Text.RegularExpressions

#End Region

Public Partial Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Setting eseguiImportazione to True lets ReadDatabase run; clearing it elsewhere stops the
    ''' import after the current row.
    ''' </summary>
    Private Async Sub StartImport()

        LogMessage("StartImportDB ", Color.Pink, True, True)
        eseguiImportazione = True

        '=========================================================== LEGGE TABELLA DB E INVIA I CAMPI IN HTML 
        Await functions.ReadDatabase(configEyesCard.dbpath)
        '***===================================================
    End Sub

End Class

<System.Runtime.InteropServices.ComVisible(True)>
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public Partial Class functions


    Public Shared Async Function ReadDatabase(dbPath As String) As Task


        Dim odbc_connString As String
        Dim odbc_dataReader As OdbcDataReader
        Dim odbc_command As OdbcCommand
        Dim odbc_cmdString As String


        Try
            Form1.LogMessage("ReadDatabase ", Color.Pink, True, True)
            ' dbPath is the folder without a trailing separator, e.g. "dati" gives
            ' "dati\archivio.mdb".
            odbc_connString = "Driver={Microsoft Access Driver (*.mdb)};Dbq=" & dbPath & "\archivio.mdb;Uid=Admin;Pwd=DB_PASSWORD_PLACEHOLDER;"

            ' Log the connection string with the Pwd value replaced by ***.
            Form1.LogMessage(Regex.Replace(odbc_connString, "Pwd=[^;]*", "Pwd=***"), Color.Black, True, False)

            'Query per pazienti: a row with a blank idcard is left out, so that CDbl never sees one
            odbc_cmdString = "SELECT *, format([datanascita], 'yyyy-MM-dd') as dataformattata from welrevia where nome<>'' and Trim(idcard)<>'' order by CDbl(idcard)"

            ' create objects for database access
            Using odbc_connection As New OdbcConnection(odbc_connString)
                Form1.LogMessage("connection", Color.Black, True, False)
                odbc_command = New OdbcCommand(odbc_cmdString, odbc_connection)

                Try
                    ' open connection to database
                    odbc_connection.Open()

                    ' execute SELECT command
                    odbc_dataReader = odbc_command.ExecuteReader()

                    Dim schema As DataTable = odbc_dataReader.GetSchemaTable()

                    ' And evaluates both sides, so Read advances before the flag is checked.
                    While (odbc_dataReader.Read() And Form1.eseguiImportazione)
                        Try

                            'Imposto una variabile testuale 'schema_comp' partendo da '{' che verrà compilata con i dati dal db
                            Dim schema_comp As String = "{"

                            ' GetSchemaTable lists every selected column, including the computed
                            ' dataformattata, so each one becomes a key in the row text.
                            For Each colonna_della_tabella As DataRow In schema.Rows

                                'utilizzo una nuova variabile 'pulitura' che è uguale al valore della colonna correntemente elaborata, con gli apici da specifiche
                                Dim pulitura As String = (RemoveSpecialChars(odbc_dataReader.Item(colonna_della_tabella("ColumnName")).ToString))

                                'aggiungo il nome della colonna, i due punti e l'uguale ad apice e il dato pulito del db
                                schema_comp = schema_comp & """" & colonna_della_tabella("ColumnName") & """:""" & pulitura & ""","

                            Next

                            'aggiungo un apice di chiusura oltre alla parentesi graffa che avevo lasciato aperta
                            schema_comp = schema_comp & """ "":"" ""}"

                            Form1.WebBrowser1.Document.InvokeScript("addRow", New Object() {schema_comp})

                            ' One-second pause per row paces the page, so 100 rows take about 100
                            ' seconds.
                            Await WaitAsynchronouslyAsync()

                        Catch ex As Exception
                            ' A failing row is logged and the loop moves on to the next one.
                            Form1.LogMessage("ReadDatabase dataReader error : " + ex.Message, Color.Red, True, False)
                        End Try
                    End While

                    'chiudo il datareader
                    odbc_dataReader.Close()

                    ' Called after the loop ends, whether all rows were read or the flag was
                    ' cleared.
                    Form1.WebBrowser1.Document.InvokeScript("importFinish", New Object() {})

                Catch ex As Exception
                    Form1.LogMessage("ReadDatabase connection error : " + ex.Message, Color.Red, True, False)
                    Form1.WebBrowser1.Document.InvokeScript("ErrorAlert", New Object() {ex.Message})
                End Try
            End Using

        Catch ex As Exception
            Form1.LogMessage("ReadDatabase - ERRORE : " + ex.Message, Color.Red, True, False)
        End Try
    End Function

    Public Shared Async Function WaitAsynchronouslyAsync() As Task

        Await Task.Delay(1000)

    End Function

End Class
