' Wraps a user provider for login and password reset. Errors are logged instead of thrown.
Imports Microsoft.VisualBasic

Namespace BLL
    Public Class Users
        Public lg As New Logging
        Public u As New DAL.UserProvider
        Public Property ID As Integer
        Public Property UserName As String
        Public Property Password As String
        Public Property Email As String
        Public Property CreateDate As Date

        Public Sub ResetPassword()
            Try
                u.ResetPassword(Me)
            Catch ex As Exception
                lg.WriteLog(ex.Message, "Reset Password Error !!")
            Finally

            End Try
        End Sub
        ''' <summary>
        ''' Returns True only when the provider yields a row. It then copies UserName, ID and Email
        ''' from that row. Any exception is logged and gives False.
        ''' </summary>
        Public Function Login() As Boolean
            Dim result As Boolean = False
            Try
                Dim da As SqlClient.SqlDataReader = u.Login(Me)
                If da.Read Then
                    Me.UserName = da("UserName").ToString()
                    Me.ID = Integer.Parse(da("ID").ToString())
                    Me.Email = da("Email").ToString()
                    result = True
                Else
                    result = False
                End If
                da.Close()
            Catch ex As Exception
                lg.WriteLog(ex.Message, "User Login Fail !!")
            Finally
            End Try
            Return result
        End Function
    End Class
End Namespace
