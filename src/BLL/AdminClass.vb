' Represents one administrator account and forwards each operation to an AdminProvider, passing
' itself so the provider can read the current property values. Login, GetByID and GetNewPassword
' copy the first returned row back into the properties. Callers therefore set the key fields first
' and read the results afterwards. GetNewPassword chains a lookup by email with ResetPassword.
Imports FenlaRen.Core.Utilities
Imports FenlaRen.Core.DAL

Namespace BLL
Public Class AdminClass
  Private _UserID As Integer
  Public Property UserID() As Integer
    Get
      Return _UserID
    End Get
    Set(ByVal value As Integer)
      _UserID = value
    End Set
  End Property
  Private _UserName As String
  Public Property UserName() As String
    Get
      Return _UserName
    End Get
    Set(ByVal value As String)
      _UserName = value
    End Set
  End Property
  Private _Password As String
  Public Property Password() As String
    Get
      Return _Password
    End Get
    Set(ByVal value As String)
      _Password = value
    End Set
  End Property
  Private _Email As String
  Public Property Email() As String
    Get
      Return _Email
    End Get
    Set(ByVal value As String)
      _Email = value
    End Set
  End Property
  Private _Permission As Integer
  Public Property Permission() As Integer
    Get
      Return _Permission
    End Get
    Set(ByVal value As Integer)
      _Permission = value
    End Set
  End Property
  Private _Status As Integer
  Public Property Status() As Integer
    Get
      Return _Status
    End Get
    Set(value As Integer)
      _Status = value
    End Set
  End Property
  Public objAdminPrv As New AdminProvider
  Public Sub New()
    objAdminPrv = New AdminProvider
  End Sub

  Public Sub Create()
    objAdminPrv.Create(Me)
  End Sub

  Public Sub Update()
    objAdminPrv.Update(Me)
  End Sub

  Public Sub Delete()
    objAdminPrv.Delete(Me)
  End Sub
  Public Function GetAll() As DataSet
    Return objAdminPrv.GetAll(Me)
  End Function

  ''' <summary>
  ''' Returns True only when the first row's ReturnValue is "1". No row, any other value or an
  ''' exception all give False.
  ''' </summary>
  Public Function ResetPassword() As Boolean
    Dim result As Boolean = False
    Try
      Dim Rd As SqlClient.SqlDataReader = objAdminPrv.ResetPassword(Me)
      If Rd.Read Then
        If Rd("ReturnValue").ToString = "1" Then
          result = True
        Else
          result = False
        End If
      End If
      Rd.Close()
    Catch ex As Exception

    End Try
    Return result
  End Function
  ''' <summary>
  ''' Returns True when the provider yields any row, filling the properties from it. Integer.Parse
  ''' throws on a non-numeric column and the exception is caught, so columns assigned earlier, such
  ''' as UserName, stay overwritten while the result is False.
  ''' </summary>
  Public Function Login() As Boolean
    Dim result As Boolean = False
    Try
      Dim Rd As SqlClient.SqlDataReader = objAdminPrv.Login(Me)
      If Rd.Read Then
        Me.UserName = Rd("UserName").ToString
        Me.UserID = Integer.Parse(Rd("UserID").ToString)
        Me.Email = Rd("Email").ToString
        Me.Permission = Integer.Parse(Rd("Permission").ToString)
        Me.Status = Integer.Parse(Rd("Status").ToString)
        result = True
      Else
        result = False
      End If
      Rd.Close()
    Catch ex As Exception

    End Try
    Return result

  End Function

  ''' <summary>
  ''' Uses the same column mapping as Login but returns nothing. A missing row or a parse error
  ''' leaves the properties unchanged or partly updated.
  ''' </summary>
  Public Sub GetByID()
    Try
      Dim Rd As SqlClient.SqlDataReader = objAdminPrv.GetByID(Me)
      If Rd.Read Then
        Me.UserName = Rd("UserName").ToString
        Me.UserID = Integer.Parse(Rd("UserID").ToString)
        Me.Email = Rd("Email").ToString
        Me.Permission = Integer.Parse(Rd("Permission").ToString)
        Me.Status = Integer.Parse(Rd("Status").ToString)
      End If
      Rd.Close()
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' There is no Try here, so a provider or read exception reaches the caller. The result is True
  ''' only when Avaiable reads exactly "Exists".
  ''' </summary>
  Public Function CheckExitsAdmin() As Boolean
    Dim Rd As SqlClient.SqlDataReader = objAdminPrv.CheckExitsAdmin(Me)
    If Rd.Read Then
      If Rd("Avaiable").ToString = "Exists" Then
        Rd.Close()
        Return True
      Else
        Rd.Close()
        Return False
      End If
    End If
    Rd.Close()
    Return False

  End Function
  Public Function CheckEmailAvaiable() As Boolean
    Dim Rd As SqlClient.SqlDataReader = objAdminPrv.CheckEmailAvaiable(Me)
    If Rd.Read Then
      If Rd("Avaiable").ToString = "Exists" Then
        Rd.Close()
        Return True
      Else
        Rd.Close()
        Return False
      End If
    End If
    Rd.Close()
    Return False

  End Function
  ''' <summary>
  ''' Returns "UserName|Email|Password", for example "admin|mail|k3Tq9z" with the six-character
  ''' generated password. It returns an empty string when ResetPassword fails or anything throws.
  ''' </summary>
  Public Function GetNewPassword() As String
    Dim result As String = ""
    Dim generator As New RandomStrings
    Try
      ' The password is set before ResetPassword(Me) because the provider receives this object and
      ' the returned string embeds the same value.
      Password = generator.GenerateRandomString(6)
      Dim Rd As SqlClient.SqlDataReader = objAdminPrv.GetUserByEmail(Me)
      ' If no account matches, UserID, UserName and Email keep their earlier values and the reset
      ' still runs with them.
      If Rd.Read Then
        Me.UserID = CInt(Rd("UserID").ToString)
        Me.UserName = Rd("UserName").ToString
        Me.Email = Rd("Email").ToString
      End If
      Rd.Close()
      result = Me.UserName & "|" & Me.Email & "|" & Me.Password
      If Not Me.ResetPassword Then
        result = ""
      End If

    Catch ex As Exception

    Finally
      generator = Nothing
    End Try
    Return result
  End Function

End Class


End Namespace
