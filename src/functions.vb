Partial Public Class functions

    ' A settings file holds one line per entry: the tag (such as [DATABASE-PATH]), "=", the value.
    ' The file and its folder are made when missing.
    Public Shared Sub WriteConfigFile(ByVal tag As String, ByVal valore As String, ByVal file As String)
        Dim righe As New List(Of String)
        IO.Directory.CreateDirectory(file.Substring(0, Math.Max(file.LastIndexOf("\"c), file.LastIndexOf("/"c))))
        If IO.File.Exists(file) Then righe.AddRange(IO.File.ReadAllLines(file))

        Dim i As Integer = righe.FindIndex(Function(riga) riga.StartsWith(tag + "="))
        If i < 0 Then
            righe.Add(tag + "=" + valore)
        Else
            righe(i) = tag + "=" + valore
        End If
        IO.File.WriteAllLines(file, righe)
    End Sub

    ' The value of the tag, or "" when the file or the tag is missing.
    Public Shared Function ReadConfigFile(ByVal tag As String, ByVal file As String) As String
        If Not IO.File.Exists(file) Then Return ""
        For Each riga As String In IO.File.ReadAllLines(file)
            If riga.StartsWith(tag + "=") Then Return riga.Substring(tag.Length + 1)
        Next
        Return ""
    End Function

    Public Shared Function ReadConfiguration(ByVal file As String) As ConfigFile
        Dim config As New ConfigFile
        config.path = ReadConfigFile("[PATH]", file)
        config.dbpath = ReadConfigFile("[DATABASE-PATH]", file)
        config.panellog = (LCase(ReadConfigFile("[PANEL-LOG]", file)) = "true")
        config.dbArchivioExists = IO.File.Exists(config.dbpath + "\archivio.mdb")
        config.dbBsmartExists = IO.File.Exists(config.dbpath + "\software2bsmart.mdb")
        Return config
    End Function

    ' Takes out of a database value what would break the row text ("key":"value",...) sent to the page.
    Public Shared Function RemoveSpecialChars(ByVal valore As String) As String
        Return Text.RegularExpressions.Regex.Replace(valore, "[""\\\p{Cc}]", "")
    End Function

    ' Sends each row of sql on software2bsmart.mdb to the page's function named by mode, in the row
    ' text that ReadDatabase builds.
    Public Shared Sub ReadSoftware2Bsmart(ByVal dbPath As String, ByVal mode As String, ByVal sql As String)
        Try
            Dim odbc_connString As String = "Driver={Microsoft Access Driver (*.mdb)};Dbq=" & dbPath & "\software2bsmart.mdb;Uid=Admin;Pwd=DB_PASSWORD_PLACEHOLDER;ReadOnly=1;"
            Using odbc_connection As New OdbcConnection(odbc_connString)
                odbc_connection.Open()
                Using odbc_dataReader As OdbcDataReader = New OdbcCommand(sql, odbc_connection).ExecuteReader()
                    While odbc_dataReader.Read()
                        Dim schema_comp As String = "{"
                        For i As Integer = 0 To odbc_dataReader.FieldCount - 1
                            schema_comp = schema_comp & """" & odbc_dataReader.GetName(i) & """:""" & RemoveSpecialChars(odbc_dataReader.Item(i).ToString) & ""","
                        Next
                        schema_comp = schema_comp & """ "":"" ""}"
                        Form1.WebBrowser1.Document.InvokeScript(mode, New Object() {schema_comp})
                    End While
                End Using
            End Using
        Catch ex As Exception
            Form1.LogMessage("ReadSoftware2Bsmart : " + ex.Message, Color.Red, True, False)
        End Try
    End Sub

End Class
