' Holds the settings and helpers the rest of the service shares: paths under the application base
' directory, the connection string list, the single DALServer instance, a cache of settings read
' from the database, and logging. Shared field initializers run top to bottom, so the paths and
' the connection string exist before DAL is built. GetConfigData fills its cache through DAL on a
' miss. Every DAL call reads GetSqlTimeout from that cache. WriteLogFile is called throughout and
' swallows its own errors.
Imports System.IO
Imports System.Data.SqlClient

Public Class Constants
    Protected Friend Shared LocalBasePath As String = GetPath(".\")
    Protected Friend Shared ConfigFile As String = LocalBasePath
    Protected Friend Shared DatetimeFrmt As String = "yyyy-MM-ddTHH:mm:ss"
    Protected Friend Shared CONNECTION_STRING As New ArrayList
    Public Shared LogFolder As String = LocalBasePath & "Logs\"
    ''' <summary>
    ''' Creating DAL runs DALServer.New, which reads ConfigFile and fills CONNECTION_STRING(0).
    ''' Those two fields, and LogFolder for what it logs, must stay declared above this line, or
    ''' they are still unset when it runs.
    ''' </summary>
    Public Shared DAL As New DALServer
    ''' <summary>
    ''' Maps ContentName to DataValue. Entries are only ever added, and the first row seen for a
    ''' name wins.
    ''' </summary>
    Private Shared ConfigData As New Dictionary(Of String, String)
    ''' <summary>
    ''' Shared sequence counter used only by GetPhotoName.
    ''' </summary>
    Protected Shared PSNC As Integer = 0

    ''' <summary>
    ''' Reads only what GetConfigData has already cached. A missing or non-numeric value is
    ''' logged and 300 seconds is used, which includes the first config load itself.
    ''' </summary>
    Public Shared ReadOnly Property GetSqlTimeout As Integer
        Get
            Try
                ' The cached string is converted to Integer implicitly and used as the command
                ' timeout in seconds.
                Return ConfigData("Host_SQL_Timeout")
            Catch ex As Exception
                WriteLogFile(ex.ToString & " -- X0SQLTIM14")
            End Try
            Return 300
        End Get
    End Property

    Public Shared Function GetConfigData(ByVal keyName As String) As String
        Try

            ' A miss re-runs the whole settings procedure and adds every new name, so one query
            ' also serves later lookups of other keys.
            If Not ConfigData.ContainsKey(keyName) Then
                WriteLogFile(" ---------- Get config data for ApiHostService")
                Using ds As DataSet = DAL.QuerySQL("etc_GetApiHostServiceDetails", 0)
                    For Each dr As DataRow In ds.Tables(0).Rows
                        Try
                            If Not ConfigData.ContainsKey(dr("ContentName")) Then
                                ConfigData.Add(dr("ContentName"), dr("DataValue"))
                            End If
                        Catch ex As Exception
                            WriteLogFile(ex.ToString & " -- X0DECE014")
                        End Try
                    Next
                End Using
            End If
        Catch ex As Exception
            WriteLogFile(ex.ToString & " -- X0SSE014")
        End Try
        ' This line sits outside the Try, so a key that is still absent after the reload raises
        ' KeyNotFoundException to the caller.
        Return ConfigData(keyName)
    End Function


    Public Shared Sub WriteLogFile(ByVal MsgText As String)

        ' The outer Catch also swallows file errors, so logging never throws into its caller.
        Try
            ' The database insert has its own empty Catch. A failed insert, including one made
            ' while CONNECTION_STRING is still empty during DAL construction, still falls through
            ' to the file log.
            Try

                Using objConn As New SqlConnection(CONNECTION_STRING(0))
                    Using cmd As New SqlCommand("etc_InsertAppLogs", objConn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@MsgText", MsgText)

                        objConn.Open()
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                        objConn.Close()
                    End Using
                End Using

            Catch
            End Try

            If (Not System.IO.Directory.Exists(LogFolder)) Then
                System.IO.Directory.CreateDirectory(LogFolder)
            End If
            ' There is one file per calendar day, named by its yyyyMMdd stamp, and entries are
            ' appended to it.
            Dim LogfileName As String = LogFolder & "veldeRenETC_API_" & Date.Now.ToString("yyyyMMdd") & ".txt"
            If Not File.Exists(LogfileName) Then
                File.Create(LogfileName).Close()
            End If
            Using sw As StreamWriter = File.AppendText(LogfileName)
                sw.Write(vbCrLf + "--------------" & Date.Now & "  >>>>>> " + vbCrLf & MsgText + vbCrLf)
                sw.Close()
            End Using
        Catch ex As Exception
        End Try


    End Sub

    Public Shared Function GetPath(ByVal MyPath As String) As String
        ' Only a leading ".\" triggers the swap, but Replace then swaps every ".\" in the string
        ' for the base directory. Strings shorter than two characters are returned unchanged.
        If MyPath.Length > 1 Then
            If MyPath.Substring(0, 2) = ".\" Then
                Return MyPath.Replace(".\", AppDomain.CurrentDomain.BaseDirectory)
            End If
        End If

        Return MyPath
    End Function

    Public Shared Function GetPhotoName(ByVal VLaneId As Integer, ByVal FrameTime As Date)
        ' Starting from 0, the counter yields 1 to 100 and then wraps to 0. "00" formatting gives
        ' two digits except for 100, which gives three.
        If PSNC > 99 Then
            PSNC = 0
        Else
            PSNC += 1
        End If
        ' The result is the two-digit lane, the frame date, the full frame timestamp to
        ' milliseconds, then the counter. For example, lane 7 with counter 5 starts "07_" and ends
        ' "05".
        Return VLaneId.ToString("00") & FrameTime.ToString("_yyyyMMdd_yyyyMMddHHmmssfff") & PSNC.ToString("00")
    End Function
    Public Shared Function ToDatetime(ByVal dt As Object) As String
        ' "T" is not a format specifier, so it appears literally between the date and the time.
        Return Convert.ToDateTime(dt).ToString(DatetimeFrmt)
    End Function
    Public Shared Function GetDateFolder(MyDate As Date) As String
        Return MyDate.ToString("yyyyMMdd") & "\"
    End Function
End Class
