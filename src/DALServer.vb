' Wraps SQL Server stored procedure calls on a connection string chosen by index from
' Constants.CONNECTION_STRING, plus typed parameter builders. The constructor fills index 0 once
' by reading the first appSettings entry of App.Config in the base directory and decrypting it.
' Decryption uses the same symmetric scheme that Encryption and Decryption expose, where
' ciphertext is stored as space-separated decimal byte values. Each query method opens and closes
' its own connection per call. The connection string can also be split into login parts, and a few
' small input and date helpers sit alongside.
Imports System.IO
Imports System.Xml
Imports System.Data.SqlClient

Public Class DALServer

    Private myConn As SqlConnection = Nothing

    ' Set the key and the initialisation vector
    Dim strKey As String = "CHANGE_ME_KEY_16"
    Dim strIV As String = "CHANGE_ME_KEY_16"

    Public Sub New()
        ' The Count check makes any later DALServer reuse the string already loaded instead of
        ' adding a second entry.
        If Constants.CONNECTION_STRING.Count = 0 Then
            Constants.CONNECTION_STRING.Add(GetConnString("App.Config"))
        End If
    End Sub

#Region "call procedure"
    ''' <summary>
    ''' Server is an index into CONNECTION_STRING. The constructor fills only index 0, so other
    ''' indices fail while the list holds one entry.
    ''' </summary>
    Public Function QuerySQL(ByVal ProcedureName As String, ByVal Server As Int16, ByVal ParamArray sqlParamList As SqlParameter()) As DataSet
        ' Create DataSet to hold the data

        Dim ds As New DataSet
        Try
            Using myConn = New SqlConnection(Constants.CONNECTION_STRING(Server))
                Using myCommand As SqlCommand = New SqlCommand(ProcedureName, myConn)
                    myCommand.CommandType = CommandType.StoredProcedure
                    ' The timeout comes from the cached settings and falls back to 300 seconds
                    ' while they are not loaded, which is the case for the settings query itself.
                    myCommand.CommandTimeout = Constants.GetSqlTimeout

                    If sqlParamList IsNot Nothing Then
                        For Each sprm As SqlParameter In sqlParamList
                            ' The caller's SqlParameter objects are attached directly. ADO.NET
                            ' lets a parameter belong to only one command at a time.
                            myCommand.Parameters.Add(sprm)
                        Next
                    End If

                    myConn.Open()

                    ' Create the DataAdapter
                    Dim sDa As SqlDataAdapter = New SqlDataAdapter(myCommand)

                    ' Fill the DataSet.
                    sDa.Fill(ds)
                    ' Detaching the parameters lets the caller reuse the same objects on another
                    ' command. This step is skipped if Fill throws.
                    myCommand.Parameters.Clear()
                    myConn.Close()
                End Using
            End Using
            ' The DataSet holds one DataTable per result set the procedure returns, in order, so
            ' callers read Tables(0) for the first.
            Return ds
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same flow as QuerySQL but for procedures run only for their effect. Exceptions propagate to
    ''' the caller.
    ''' </summary>
    Public Sub ExecuteSQL(ByVal ProcedureName As String, ByVal Server As Int16, ByVal ParamArray sqlParamList As SqlParameter())
        Try
            Using myConn = New SqlConnection(Constants.CONNECTION_STRING(Server))
                Using myCommand As SqlCommand = New SqlCommand(ProcedureName, myConn)
                    myCommand.CommandType = CommandType.StoredProcedure
                    myCommand.CommandTimeout = Constants.GetSqlTimeout

                    If sqlParamList IsNot Nothing Then
                        For Each sprm As SqlParameter In sqlParamList
                            myCommand.Parameters.Add(sprm)
                        Next
                    End If

                    myConn.Open()
                    myCommand.ExecuteNonQuery()
                    myCommand.Parameters.Clear()
                    myConn.Close()
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the procedure returns no rows.
    ''' </summary>
    Public Function QueryScalarSQL(ByVal ProcedureName As String, ByVal Server As Int16, ByVal ParamArray sqlParamList As SqlParameter()) As Object
        Dim Result As Object = Nothing
        Try
            Using myConn = New SqlConnection(Constants.CONNECTION_STRING(Server))

                Using myCommand As SqlCommand = New SqlCommand(ProcedureName, myConn)
                    myCommand.CommandType = CommandType.StoredProcedure
                    myCommand.CommandTimeout = Constants.GetSqlTimeout

                    If sqlParamList IsNot Nothing Then
                        For Each sprm As SqlParameter In sqlParamList
                            myCommand.Parameters.Add(sprm)
                        Next
                    End If

                    myConn.Open()
                    Result = myCommand.ExecuteScalar()
                    myCommand.Parameters.Clear()
                    myConn.Close()
                End Using
            End Using
            Return Result
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "get sql parameter"

    ''' <summary>
    ''' A Size of -1 means no explicit size, leaving the length to be inferred from the value. Any
    ''' other number fixes the length, e.g. VarChar 50.
    ''' </summary>
    Public Function GetSqlParam(ByVal Name As String, ByVal Type As SqlDbType, ByVal Size As Integer, ByVal Value As String) As SqlParameter
        Dim MyParameter As SqlParameter = Nothing
        If Size = -1 Then
            MyParameter = New SqlParameter(Name, Type)
        Else
            MyParameter = New SqlParameter(Name, Type, Size)
        End If
        MyParameter.Value = Value
        Return MyParameter
    End Function
    ''' <summary>
    ''' The value is stored as a string. Conversion to Type happens when the command executes.
    ''' </summary>
    Public Function GetSqlParam(ByVal Name As String, ByVal Type As SqlDbType, ByVal Value As String) As SqlParameter
        Dim MyParameter As SqlParameter = Nothing
        MyParameter = New SqlParameter(Name, Type)
        MyParameter.Value = Value
        Return MyParameter
    End Function
    ''' <summary>
    ''' Overload resolution picks this for non-string values such as dates and numbers.
    ''' </summary>
    Public Function GetSqlParam(ByVal Name As String, ByVal Type As SqlDbType, ByVal Value As Object) As SqlParameter
        Dim MyParameter As SqlParameter = Nothing
        MyParameter = New SqlParameter(Name, Type)
        MyParameter.Value = Value
        Return MyParameter

    End Function
    ''' <summary>
    ''' Used for binary values such as VarBinary columns.
    ''' </summary>
    Public Function GetSqlParam(ByVal Name As String, ByVal Type As SqlDbType, ByVal Value() As Byte) As SqlParameter
        Dim MyParameter As SqlParameter = Nothing
        MyParameter = New SqlParameter(Name, Type)
        MyParameter.Value = Value
        Return MyParameter
    End Function

#End Region

    ''' <summary>
    ''' Empty input is returned as is. Otherwise the text goes through a UTF-8 StreamWriter into a
    ''' Rijndael encryptor keyed by the ASCII bytes of strKey and strIV, with the default block mode
    ''' and padding.
    ''' </summary>
    Public Function Encryption(ByVal str As String) As String
        If str.Length = 0 Then Return str

        Using msEncrypt As New IO.MemoryStream()
            Dim byKey() As Byte = System.Text.Encoding.ASCII.GetBytes(strKey)
            Dim byIV() As Byte = System.Text.Encoding.ASCII.GetBytes(strIV)
            ' Instantiate a new RijndaelManaged object to perform string symmetric encryption
            Dim rmEncrypted As New System.Security.Cryptography.RijndaelManaged()
            ' Instantiate a new encryptor from our RijndaelManaged object
            ' Instantiate a new CryptoStream object to process the data and write it to the
            ' memory stream

            Using csEncrypt As New System.Security.Cryptography.CryptoStream(msEncrypt, rmEncrypted.CreateEncryptor(byKey, byIV), System.Security.Cryptography.CryptoStreamMode.Write)
                Using swEncrypt As New IO.StreamWriter(csEncrypt)
                    swEncrypt.Write(str)
                End Using

            End Using

            ' Convert the encrypted stream to a printable string using a
            ' StringBuilder object.
            Dim sBuilder As New System.Text.StringBuilder()
            ' The CryptoStream has already been disposed here, which writes the final padded block
            ' into msEncrypt before it is read.
            Dim bResult() As Byte = msEncrypt.ToArray()
            ' Each byte becomes its decimal value, with single spaces between. For example, bytes
            ' 3, 250 and 17 become "3 250 17", which stringToByteArray reverses.
            For i As Integer = 0 To bResult.Length - 1
                If i = bResult.Length - 1 Then
                    sBuilder.Append(bResult(i))
                Else
                    sBuilder.Append(bResult(i) & " ")
                End If
            Next

            ' Return the encrypted string

            Return sBuilder.ToString
        End Using

    End Function

    ''' <summary>
    ''' Expects the space-separated form that Encryption produces. The empty check matters because
    ''' splitting "" yields one empty token that Convert.ToByte rejects.
    ''' </summary>
    Public Function Decryption(ByVal str As String) As String
        If str.Length = 0 Then Return ""

        Dim strResult As String = ""
        Dim bIn() As Byte = stringToByteArray(str)
        Dim byKey() As Byte = System.Text.Encoding.ASCII.GetBytes(strKey)
        Dim byIV() As Byte = System.Text.Encoding.ASCII.GetBytes(strIV)

        Using msDecrypt As New System.IO.MemoryStream(bIn)
            ' Instantiate a new RijndaelManaged object to perform string symmetric encryption

            Dim rmDecrypted As New System.Security.Cryptography.RijndaelManaged()

            Using csDecrypt As New System.Security.Cryptography.CryptoStream(msDecrypt, rmDecrypted.CreateDecryptor(byKey, byIV), System.Security.Cryptography.CryptoStreamMode.Read)

                Using srDecrypt As New System.IO.StreamReader(csDecrypt)
                    strResult = srDecrypt.ReadToEnd()
                End Using

            End Using
        End Using
        Return strResult
    End Function


    ''' <summary>
    ''' Splits on single spaces. Any token that is not a decimal number from 0 to 255 makes
    ''' Convert.ToByte throw.
    ''' </summary>
    Public Function stringToByteArray(str As String) As Byte()
        Dim characters As String() = str.Split(" ")
        Dim bytes(characters.Length - 1) As Byte
        For index As Integer = 0 To characters.Length - 1
            bytes(index) = System.Convert.ToByte(characters(index))
        Next
        Return bytes
    End Function

    ''' <summary>
    ''' Returns "" when the file is missing or any step fails. When called from the constructor the
    ''' list is still empty, so a logged failure reaches only the file log.
    ''' </summary>
    Public Function GetConnString(ByVal Name As String) As String
        Dim connString As String = ""
        Try

            Dim FileName As String = Constants.ConfigFile & Name
            If File.Exists(FileName) = True Then
                Dim ConfigXml As New XmlDocument
                ConfigXml.Load(FileName)
                ' Get elements
                Dim Nodes As XmlNodeList = ConfigXml.GetElementsByTagName("appSettings")

                ' Only the first child of the first appSettings element is read, so the connection
                ' string must be the first entry there.
                Dim kids As XmlNodeList = Nodes(0).ChildNodes
                Dim attrCol As XmlAttributeCollection = kids(0).Attributes

                For Each attribute As XmlAttribute In attrCol
                    If attribute.Name = "value" Then
                        ' The attribute decrypted is the second one by position, not the one
                        ' matched by name. The entry must therefore list its value attribute
                        ' second, after a key attribute for example.
                        connString = Decryption(attrCol(1).InnerXml)
                    End If
                Next
                ConfigXml = Nothing
            End If
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString)
        End Try

        Return connString
    End Function

    Public Function GetCrystalLoginInfo(ByVal Servers As Int16) As String()
        Try
            Dim tmpList(3) As String
            ' Assumes the string begins with exactly these four parts in this order. Each part
            ' yields the text between its first and second "=", so a value containing "=" is cut
            ' short.
            Dim LoginInfoList() As String = Constants.CONNECTION_STRING(Servers).Split(";")

            tmpList(0) = LoginInfoList(0).Split("=")(1) 'server
            tmpList(1) = LoginInfoList(1).Split("=")(1) 'database
            tmpList(2) = LoginInfoList(2).Split("=")(1) 'user id
            tmpList(3) = LoginInfoList(3).Split("=")(1) 'password
            Return tmpList
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Keys other than digits and the period return True at once. For those keys, the segment of
    ''' sender's text after the first colon decides. A period when that segment already has one
    ''' returns True, as does any such key once the segment has exactly two decimal places; anything
    ''' else returns False. For example, "Amt:12.34" with key "5" gives True, while "Amt:12.3" gives
    ''' False.
    ''' </summary>
    Public Function MoneyValidate(sender As Object, e As Char) As Boolean
        Dim intKeyAscii As Int32 = AscW(e)
        ' And binds tighter than Or, so this tests for a digit 0 to 9 or a period.
        If intKeyAscii > 47 And intKeyAscii < 58 Or intKeyAscii = 46 Then
            Dim strInputText As String = sender.ToString()
            If strInputText.Contains(":") Then
                Dim strInput As String() = strInputText.Split(":")
                If intKeyAscii = 46 Then
                    If strInput(1).IndexOf(".") > -1 Then
                        ' allow 1 period for decimal
                        Return True
                    End If
                End If
                If strInput(1).Contains(".") Then
                    Dim strArr As String() = strInput(1).Split(".")
                    If strArr(1).Length = 2 Then
                        'allow max. decimal places = 2
                        Return True
                    End If
                End If
            End If
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Joins the parts with "/" as day/month/year when the flag is set, otherwise as
    ''' month/day/year, without validating them.
    ''' </summary>
    Public Function GetDateFormate(ByVal day As String, ByVal month As String, ByVal year As String, ByVal DateFormate_ddMMyyyy As Boolean) As String
        Dim rtnDate As String = ""
        If DateFormate_ddMMyyyy Then
            rtnDate = day & "/" & month & "/" & year
        Else
            rtnDate = month & "/" & day & "/" & year
        End If
        Return rtnDate
    End Function

End Class
