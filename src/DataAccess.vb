' Defines the base class the providers inherit, which holds the connection string and optional
' ADO.NET objects, plus a file logger for errors. Providers built on SqlHelper use strConn, while
' OpenConnect and CloseConnect manage sqlConn for code that works with it directly. WriteLog
' appends one line per error to a daily file under ~/Logging.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Security.Cryptography
Imports System.IO

Public Class DataAccess

    Public sqlConn As SqlConnection
    Public sqlDbRead As SqlDataReader
    Public dbSet As DataSet
    Public sqlCmd As SqlCommand
    Public sqlAdp As SqlDataAdapter
    ''' <summary>
    ''' Set per instance when the object is built. A subclass constructor may overwrite it, as
    ''' PublicUploadProvider does.
    ''' </summary>
    Public strConn As String = Configs.ConnectionString

    Sub OpenConnect()
        Try
            ' Each call builds a new connection and replaces any earlier one. An open failure is
            ' swallowed and leaves sqlConn closed, with no error raised.
            Me.sqlConn = New SqlConnection(Me.strConn)
            If Me.sqlConn.State = ConnectionState.Closed Then
                Me.sqlConn.Open()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Sub CloseConnect()
        Try
            If Not (Me.sqlConn Is Nothing) AndAlso Me.sqlConn.State = ConnectionState.Open Then
                Me.sqlConn.Close()
            End If
            ' Clearing the field lets a later OpenConnect start fresh; errors on close are
            ' ignored.
            Me.sqlConn = Nothing
        Catch ex As Exception
        End Try
    End Sub

End Class

Public Class Logging

    Public Sub WriteLog(ByVal sErrMsg As String, ByVal fileError As String)
        Dim sw_log As System.IO.StreamWriter
        Dim log_date As String = Date.Now.ToString & " ==> "
        Dim y As String = Date.Now.Year.ToString
        Dim m As String = Date.Now.Month.ToString
        Dim d As String = Date.Now.Day.ToString
        Dim file_log_date As String = y & m & d
        ' Day and month are not zero-padded, so day 5 of month 3 gives Log_5-3-<year>.melnovel. A
        ' current HTTP request is needed for MapPath and for the client address.
        Dim file_log As String = System.Web.HttpContext.Current.Server.MapPath("~/Logging/Log_" & d & "-" & m & "-" & y & ".melnovel")
        If sErrMsg = "Thread was being aborted." Then 'Skip the exception raised when Response ends the request.
            Exit Sub
        Else
            sw_log = New System.IO.StreamWriter(file_log, True)
            ' Each line reads time ==> message ==> fileError ==> client address and is appended to
            ' that day's file.
            sw_log.WriteLine(log_date & sErrMsg & " ==> " & fileError & " ==> " & System.Web.HttpContext.Current.Request.UserHostAddress.ToString())
            sw_log.Flush()
            sw_log.Close()
        End If
    End Sub
End Class
