Imports System.IO
Imports System.Security.Cryptography
Imports System.Text


''' <summary>
''' Copies rows from a local SQLite database into a SQL Server database and lets the user run typed
''' queries against either one. On load the form builds the SQLite connection from myDB.s3db and the
''' SQL Server connection from the first record of Config.xml, decrypting the stored password or, if
''' that fails, encrypting it and saving it back. Transfer walks the SQLite tables listed in
''' sqlite_master, matches each one's columns against the same-named SQL Server table and inserts
''' every row as its own parameterized statement. The connection fields are shared by all handlers,
''' so Form1_Load must run before any button is used.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Holds the SQLite connection string first, then is overwritten with the SQL Server one, so
    ''' after load it only describes sql_conn.
    ''' </summary>
    Public sqlstr As String = ""
    Public sql_conn As SqlClient.SqlConnection = New SqlClient.SqlConnection
    Public sql_connLite As SQLite.SQLiteConnection = New SQLite.SQLiteConnection
    ''' <summary>
    ''' Captured when the form is created; both myDB.s3db and Config.xml are resolved against this
    ''' working directory, which need not be the executable's folder.
    ''' </summary>
    Public strpath As String = Directory.GetCurrentDirectory
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim path As String
        path = strpath & "\" & "myDB.s3db"
        sqlstr = "Data Source=" & path & ";Version=3;"
        sql_connLite = New SQLite.SQLiteConnection(sqlstr)

        Dim ds As DataSet = New DataSet
        ' ReadXml infers a table from the file; only row 0 of table 0 is read, so Config.xml must
        ' hold at least one record with Servername, Username, Password and Database elements.
        ds.ReadXml(strpath & "\" & "Config.xml")
        Dim Server As String
        Dim Username As String
        Dim Password As String
        Dim Database As String
        Server = ds.Tables(0).Rows(0).Item("Servername")
        Username = ds.Tables(0).Rows(0).Item("Username")
        Password = ds.Tables(0).Rows(0).Item("Password")

        Try
            ' Decrypt throws when the stored text is not valid Base64 or does not decrypt with
            ' this key, which is taken to mean a plain password. The catch then saves its
            ' encrypted form, so later starts find ciphertext, while this run keeps using the
            ' plain value.
            Password = Decrypt(Password, "YOUR_PASSPHRASE", "YOUR_SALT")
        Catch ex As Exception
            ds.Tables(0).Rows(0).Item("Password") = Encrypt(Password, "YOUR_PASSPHRASE", "YOUR_SALT")
            ds.WriteXml(strpath & "\" & "Config.xml")
        End Try


        Database = ds.Tables(0).Rows(0).Item("Database")
        sqlstr = "Server=" & Server & ";uid=" & Username & ";pwd=" & Password & ";database=" & Database
        ' An empty Username switches to Windows integrated authentication, and the uid/pwd string
        ' built above is discarded.
        If Username = "" Then
            sqlstr = "Server=" & Server & ";integrated security=SSPI" & ";database=" & Database
        End If
        ' The connection is created but not opened here; Transfer opens and closes it once per
        ' table.
        sql_conn = New SqlClient.SqlConnection(sqlstr)



    End Sub
    Public Sub Transfer()
        ' sqlite_sequence is SQLite's own AUTOINCREMENT bookkeeping table, so it is left out of
        ' the copy.
        Dim cmd_table As SQLite.SQLiteDataAdapter = New SQLite.SQLiteDataAdapter("SELECT name FROM sqlite_master WHERE type='table' and name<>'sqlite_sequence'", sql_connLite)

        Dim dt_table As DataTable = New DataTable
        cmd_table.Fill(dt_table)
        Dim i As Int16
        Dim ColList As String = ""
        For i = 1 To dt_table.Rows.Count
            Try
                Dim i2 As Integer
                Dim tablename As String
                tablename = dt_table.Rows(i - 1).Item("name")
                ' limit 0 here and top 0 below return no rows, only schemas, so the two tables'
                ' column names and types can be compared cheaply.
                Dim cmdsqlrLite As SQLite.SQLiteDataAdapter = New SQLite.SQLiteDataAdapter("select * from " & tablename & " limit 0 ", sql_connLite)
                Dim dtsqlrLite As DataTable = New DataTable
                cmdsqlrLite.Fill(dtsqlrLite)

                Dim cmdsqlServer As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("select top 0 * from " & tablename, sql_conn)
                Dim dtsqlServer As DataTable = New DataTable
                cmdsqlServer.Fill(dtsqlServer)
                Dim InsertColST As String
                InsertColST = ""
                For i2 = 1 To dtsqlServer.Columns.Count
                    ' Only columns present in both tables are copied; columns found on one side
                    ' only are skipped.
                    If dtsqlrLite.Columns.Contains(dtsqlServer.Columns(i2 - 1).ColumnName) = True Then
                        If InsertColST <> "" Then
                            InsertColST = InsertColST & ","

                        End If
                        ' For SQL Server DateTime columns the SQLite value is read as Unix seconds
                        ' and aliased back to its own name, so 86400 arrives as '1970-01-02
                        ' 00:00:00'.
                        If dtsqlServer.Columns(i2 - 1).DataType.ToString = "System.DateTime" Then
                            InsertColST = InsertColST & "datetime(" & dtsqlServer.Columns(i2 - 1).ColumnName & ", 'unixepoch') " & dtsqlServer.Columns(i2 - 1).ColumnName
                        Else

                            InsertColST = InsertColST & dtsqlServer.Columns(i2 - 1).ColumnName
                        End If
                    End If
                Next
                Dim cmdsqlrLite2 As SQLite.SQLiteDataAdapter = New SQLite.SQLiteDataAdapter("select " & InsertColST & " from " & tablename, sql_connLite)
                Dim dtsqlrLite2 As DataTable = New DataTable
                cmdsqlrLite2.Fill(dtsqlrLite2)
                sql_conn.Open()
                ' IDENTITY_INSERT lets rows keep their original identity values; it applies to the
                ' session on the connection just opened.
                Dim cmdInsert As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("SET IDENTITY_INSERT " & tablename & " ON", sql_conn)
                Try
                    cmdInsert.SelectCommand.ExecuteNonQuery()
                Catch ex As Exception
                    ' a table without an identity column takes its rows without it
                End Try
                For i2 = 1 To dtsqlServer.Columns.Count
                    ColList = ColList & "," & dtsqlServer.Columns(i2 - 1).DataType.ToString

                Next
                ' Keeps only the message of the last row that failed, shown once after the whole
                ' table.
                Dim RowError As String = ""
                For i2 = 1 To dtsqlrLite2.Rows.Count
                    Dim i3 As Int16
                    Dim ColInsert As String
                    ColInsert = ""
                    Dim ColValues As String
                    ColValues = ""
                    Dim ColInsert_NoUpdate As String
                    ColInsert_NoUpdate = ""
                    Dim ColValues_NoUpdate As String
                    ColValues_NoUpdate = ""
                    ' Builds two lists per row: a full one, and one that leaves out any column
                    ' named image, in any letter case.
                    For i3 = 1 To dtsqlrLite2.Columns.Count
                        If ColInsert <> "" Then
                            ColInsert = ColInsert & ","
                            ColValues = ColValues & ","
                        End If
                        ColInsert = ColInsert & dtsqlrLite2.Columns(i3 - 1).ColumnName
                        If dtsqlrLite2.Columns(i3 - 1).ColumnName.ToLower = "image" Then
                            ColValues = ColValues & "@" & dtsqlrLite2.Columns(i3 - 1).ColumnName
                        Else
                            If ColInsert_NoUpdate <> "" Then
                                ColInsert_NoUpdate = ColInsert_NoUpdate & ","
                                ColValues_NoUpdate = ColValues_NoUpdate & ","
                            End If
                            ColInsert_NoUpdate = ColInsert_NoUpdate & dtsqlrLite2.Columns(i3 - 1).ColumnName

                            ' A DBNull or empty value both become "" through ToString and are
                            ' written as a literal NULL instead of a parameter.
                            Dim value As String = "NULL"
                            If dtsqlrLite2.Rows(i2 - 1).Item(i3 - 1).ToString <> "" Then
                                ' Naming parameters by column position lets both statements share
                                ' them: with value "abc" in column 3 and nothing in column 4, both
                                ' lists get @v3,NULL.
                                value = "@v" & i3
                            End If
                            ColValues = ColValues & value
                            ColValues_NoUpdate = ColValues_NoUpdate & value
                        End If
                    Next
                    ' Uses INSERT ... SELECT @v1,@v2 rather than VALUES; the image column is bound
                    ' by its own name, such as @image.
                    cmdInsert = New SqlClient.SqlDataAdapter("insert into " & tablename & " (" & ColInsert & ")" & " select " & ColValues, sql_conn)
                    Dim cmdInsert_NoUpdate As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("insert into  " & tablename & " (" & ColInsert_NoUpdate & ")" & " select " & ColValues_NoUpdate, sql_conn)
                    For i3 = 1 To dtsqlrLite2.Columns.Count
                        If dtsqlrLite2.Columns(i3 - 1).ColumnName.ToLower = "image" Then
                            ' Image values are bound as the raw object, while all other values are
                            ' bound as strings and left to SQL Server to convert to the column
                            ' type.
                            cmdInsert.SelectCommand.Parameters.AddWithValue("@" & dtsqlrLite2.Columns(i3 - 1).ColumnName, dtsqlrLite2.Rows(i2 - 1).Item(i3 - 1))
                        ElseIf dtsqlrLite2.Rows(i2 - 1).Item(i3 - 1).ToString <> "" Then
                            cmdInsert.SelectCommand.Parameters.AddWithValue("@v" & i3, dtsqlrLite2.Rows(i2 - 1).Item(i3 - 1).ToString)
                            cmdInsert_NoUpdate.SelectCommand.Parameters.AddWithValue("@v" & i3, dtsqlrLite2.Rows(i2 - 1).Item(i3 - 1).ToString)
                        End If

                    Next

                    ' The full insert is tried first. On any error the same row is retried without
                    ' image columns, and if that also fails the message is recorded and the loop
                    ' moves on, so one bad row does not stop the table.
                    Try
                        cmdInsert.SelectCommand.ExecuteNonQuery()

                    Catch ex As Exception
                        Try
                            cmdInsert_NoUpdate.SelectCommand.ExecuteNonQuery()

                        Catch ex2 As Exception
                            RowError = ex2.Message
                        End Try


                    End Try


                Next


                ' The connection is closed after each table because SQL Server allows
                ' IDENTITY_INSERT ON for only one table per session.
                sql_conn.Close()
                If RowError <> "" Then
                    MsgBox(tablename & ": " & RowError)
                End If

            Catch ex As Exception
                ' Any failure for a table, such as no matching SQL Server table, closes the
                ' connection if needed, reports the error and continues with the next table.
                If sql_conn.State = ConnectionState.Open Then
                    sql_conn.Close()
                End If
                MsgBox(ex.Message)
            End Try
        Next
        MsgBox("Done")
    End Sub
    ''' <summary>
    ''' Reverses Encrypt using the same setup: a 32-byte key derived with PBKDF2 over two iterations
    ''' from the pass phrase and ASCII salt, the same fixed IV, and AES in CBC mode with default
    ''' padding. The salt must be at least 8 bytes, or Rfc2898DeriveBytes throws.
    ''' </summary>
    Public Function Decrypt(cipherText As String, passPhrase As String, saltvalue As String) As String

        Dim passwordIterations = 2
        Dim keySize = 256
        Dim initVector = "@1B2c3D4e5F6g7H8"
        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltvalue)
        Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)

        Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)
        Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)
        Dim symmetricKey As New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC

        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)
        Dim memoryStream As New MemoryStream(cipherTextBytes)
        Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)

        ' Padded plaintext is never longer than its ciphertext, so the buffer is large enough, and
        ' decryptedByteCount limits decoding to the bytes actually produced.
        Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length - 1) {}
        Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
        memoryStream.Close()
        cryptoStream.Close()

        Dim plainText As String = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
        Return plainText


    End Function
    ''' <summary>
    ''' Encrypts with its own fixed pass phrase and salt and drops the last two characters. A
    ''' password under 16 bytes gives one 16-byte block, which is 24 Base64 characters ending in
    ''' "==", so 22 are returned.
    ''' </summary>
    Public Function EncryptPassword(Password As String) As String
        Dim val As String
        val = Encrypt(Password, "A", "CDEFGHIJ")
        val = Mid(val, 1, val.Length - 2)
        Return val
    End Function
    ''' <summary>
    ''' Output is Base64 of the plaintext padded up to the next 16-byte block: 5 ASCII characters
    ''' give 16 bytes (24 chars), while exactly 16 bytes give 32 bytes (44 chars), because a full
    ''' padding block is added.
    ''' </summary>
    Public Function Encrypt(plainText As String, PassPhrase As String, SaltValue As String, Optional ToInteger As Boolean = False) As String
        Dim passwordIterations = 2
        Dim keySize = 256
        Dim initVector = "@1B2c3D4e5F6g7H8"
        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(SaltValue)
        Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(plainText)

        Dim password As New Rfc2898DeriveBytes(PassPhrase, saltValueBytes, passwordIterations)
        Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)
        Dim symmetricKey As New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC

        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)
        Dim memoryStream As New MemoryStream()
        Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
        ' Writes the padded final block; without it ToArray would miss the last block, and Decrypt
        ' would fail on the shortened result.
        cryptoStream.FlushFinalBlock()
        Dim cipherTextBytes As Byte() = memoryStream.ToArray()
        memoryStream.Close()
        cryptoStream.Close()
        Dim CipherText As String = Convert.ToBase64String(cipherTextBytes)

        Return CipherText
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            ' Runs whatever is typed in the text box as a SQLite query and shows the result in the
            ' grid; any error only shows a message.
            Dim cmdsqlrLite As SQLite.SQLiteDataAdapter = New SQLite.SQLiteDataAdapter(RichTextBox1.Text, sql_connLite)
            Dim dtsqlrLite As New DataTable
            cmdsqlrLite.Fill(dtsqlrLite)
            DataGridView1.DataSource = dtsqlrLite
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub BtTransfer_Click(sender As Object, e As EventArgs) Handles btTransfer.Click
        Transfer()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Try
            ' The same as Button1 against SQL Server; Fill opens and closes the closed connection
            ' itself.
            Dim cmdsqlServer As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(RichTextBox1.Text, sql_conn)
            Dim dtsqlServer As New DataTable
            cmdsqlServer.Fill(dtsqlServer)
            DataGridView1.DataSource = dtsqlServer
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
