' Part of the SQL Server stand-in: the stored procedures that the project calls and nothing else.
' Each table is a tab-separated file in the data folder, its first line the column names; the
' config rows come from the config file.
Imports System.IO

Public Class ProcedureException
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Module Procedures
    Public DataFolder As String
    Public ConfigFile As String
    Private ReadOnly Gate As New Object

    Public Function Run(name As String, args As Dictionary(Of String, Object)) As DataTable
        SyncLock Gate
            Select Case name.ToLowerInvariant()
                Case "etc_getapihostservicedetails"
                    Dim table As DataTable = NewTable("ContentName", "DataValue")
                    For Each row As String() In ReadRows(ConfigFile)
                        table.Rows.Add(row(0), row(1))
                    Next
                    Return table
                Case "prc_getplazaname"
                    Dim table As DataTable = NewTable("PlazaName")
                    table.Rows.Add(Config("PlazaName"))
                    Return table
                Case "etc_insertapplogs"
                    Append("AppLogs", {"LoggedAt", "MsgText"}, {Now, Arg(args, "@MsgText")})
                Case "etc_api_resp_updatemsg"
                    Append("Messages", {"msgId", "transId", "result", "errCode"}, ArgList(args, "@msgId", "@transId", "@result", "@errCode"))
                Case "etc_api_resp_exception"
                    Append("ExceptionTags", {"msgId", "transId", "result", "tagId"}, ArgList(args, "@msgId", "@transId", "@result", "@tagId"))
                Case "etc_api_resp_notification"
                    Dim details As Object() = ArgList(args, "@msgId", "@transId", "@result", "@tagId", "@VEHICLECLASS", "@REGNUMBER", "@COMVEHICLE", "@TOLLFARE", "@FARETYPE")
                    Dim apiTime As Date = Now
                    Dim apiMsgId As String = (ReadRows(TablePath("Notifications")).Count + 1).ToString("D10")
                    Append("Notifications", {"msgId", "transId", "result", "tagId", "VEHICLECLASS", "REGNUMBER", "COMVEHICLE", "TOLLFARE", "FARETYPE", "api_MsgId", "api_Time"},
                           details.Concat({apiMsgId, apiTime}).ToArray())
                    Dim table As DataTable = NewTable("api_Time", "CCHPlazaCode", "api_MsgId")
                    table.Columns(0).DataType = GetType(Date)
                    table.Rows.Add(apiTime, Config("CCHPlazaCode"), apiMsgId)
                    Return table
                Case "etc_api_resp_queryexceptiontable"
                    Dim message As Object() = ArgList(args, "@msgId", "@transId", "@result", "@ts", "@totalTagsInMsg")
                    For Each tag As Object() In Arg(args, "@tblExceptionTags")
                        Append("QueryExceptionTags", {"msgId", "transId", "result", "ts", "totalTagsInMsg", "Ident", "tagId", "opTag", "updatedTime", "descTag"},
                               message.Concat(tag).ToArray())
                    Next
                Case Else
                    Throw New ProcedureException(2812, "Could not find stored procedure '" & name & "'.")
            End Select
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Only missing parameters are checked. A parameter the procedure does not name is silently
    ''' ignored here, while SQL Server refuses a call with too many arguments (error 8144).
    ''' </summary>
    Private Function Arg(args As Dictionary(Of String, Object), name As String) As Object
        If Not args.ContainsKey(name) Then
            Throw New ProcedureException(201, "Procedure or function expects parameter '" & name & "', which was not supplied.")
        End If
        Return args(name)
    End Function

    Private Function ArgList(values As Dictionary(Of String, Object), ParamArray names As String()) As Object()
        Return names.Select(Function(name) Arg(values, name)).ToArray()
    End Function

    Private Function Config(name As String) As String
        Return ReadRows(ConfigFile).First(Function(row) row(0) = name)(1)
    End Function

    Private Function NewTable(ParamArray columns As String()) As DataTable
        Dim table As New DataTable
        For Each column As String In columns
            table.Columns.Add(column)
        Next
        Return table
    End Function

    Private Function TablePath(table As String) As String
        Return Path.Combine(DataFolder, table & ".tsv")
    End Function

    ' The rows below the header line; a missing file has none.
    Private Function ReadRows(file As String) As List(Of String())
        If Not IO.File.Exists(file) Then Return New List(Of String())
        Return IO.File.ReadAllLines(file).Skip(1).Select(Function(line) line.Split(ControlChars.Tab)).ToList()
    End Function

    ' Tabs, line breaks and backslashes in a value are written as \t, \n, \r and \\.
    Private Sub Append(table As String, columns As String(), values As Object())
        Dim file As String = TablePath(table)
        If Not IO.File.Exists(file) Then IO.File.WriteAllText(file, String.Join(ControlChars.Tab, columns) & vbLf)
        Dim cells As IEnumerable(Of String) = values.Select(Function(value) If(TypeOf value Is Date, CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff"), CStr(value)))
        IO.File.AppendAllText(file, String.Join(ControlChars.Tab, cells.Select(Function(cell) If(cell, "").Replace("\", "\\").Replace(vbTab, "\t").Replace(vbCr, "\r").Replace(vbLf, "\n"))) & vbLf)
    End Sub
End Module
