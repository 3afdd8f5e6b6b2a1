' Manages rows that describe publicly uploaded files and passes each whole object to a data
' provider for listing, updating, lookup and deletion. The properties hold one upload's record,
' and each instance owns its own provider. DeleteUpload is the only method with logic of its own.
' It reloads the record by the current object's values, builds the storage paths of the stored
' variants of the file, deletes the row, and returns those paths so the caller can act on the
' files.
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Namespace BLL
    Public Class PublicUploads
        Private _UploadID As String
        Private _UploadName As String
        Private _CreateDate As Date
        Private _Status As Boolean
        Private _UploadBy As String
        Private _AddedByIP As String
        ''' <summary>
        ''' TotalRecord and OrderBy are not read by any method here. They still reach the provider,
        ''' because every call passes the whole object.
        ''' </summary>
        Private _TotalRecord As Integer
        Private _OrderBy As String
        Public Property OrderBy() As String
            Get
                Return Me._OrderBy
            End Get
            Set(ByVal value As String)
                Me._OrderBy = value
            End Set
        End Property
        Public Property TotalRecord() As Integer
            Get
                Return Me._TotalRecord
            End Get
            Set(ByVal value As Integer)
                Me._TotalRecord = value
            End Set
        End Property
        Public Property UploadID() As String
            Get
                Return Me._UploadID
            End Get
            Set(ByVal value As String)
                Me._UploadID = value
            End Set
        End Property
        Public Property UploadName() As String
            Get
                Return Me._UploadName
            End Get
            Set(ByVal value As String)
                Me._UploadName = value
            End Set
        End Property
        Public Property CreateDate() As Date
            Get
                Return Me._CreateDate
            End Get
            Set(ByVal value As Date)
                Me._CreateDate = value
            End Set
        End Property
        Public Property Status() As Boolean
            Get
                Return Me._Status
            End Get
            Set(ByVal value As Boolean)
                Me._Status = value
            End Set
        End Property
        Public Property UploadBy() As String
            Get
                Return Me._UploadBy
            End Get
            Set(ByVal value As String)
                Me._UploadBy = value
            End Set
        End Property
        Public Property AddedByIP() As String
            Get
                Return Me._AddedByIP
            End Get
            Set(ByVal value As String)
                Me._AddedByIP = value
            End Set
        End Property
        ''' <summary>
        ''' Created per instance, so every BLL.PublicUploads object talks to its own provider.
        ''' </summary>
        Dim objPUpload As New DAL.PublicUploadProvider
        Public Function GetUpload() As DataSet
            Return objPUpload.GetUpload(Me)
        End Function
        Public Sub UpdateUpload()
            objPUpload.UpdateUpload(Me)
        End Sub
        ''' <summary>
        ''' Returns a pipe-separated list of relative paths for the upload's stored files, or "No
        ''' Image Selected" when the lookup finds no row. The row is deleted only in the found case,
        ''' and only after the paths have been built from its values. The reader is closed in both
        ''' cases before returning.
        ''' </summary>
        Public Function DeleteUpload() As String
            Dim da As SqlClient.SqlDataReader
            Dim result As String = ""
            da = objPUpload.GetByID(Me)
            If da.Read Then
                Me.UploadID = da("UploadID").ToString
                Me.UploadName = da("UploadName").ToString
                ' The record's fields overwrite the current object, so after this call the object
                ' describes the deleted upload.
                Me.CreateDate = Date.Parse(da("CreateDate").ToString)
                Me.UploadBy = da("UploadBy").ToString
                ' Month and day are padded to two digits by prefixing "0" and keeping the last two
                ' characters: month 3 gives "03" to "03", and month 12 gives "012" to "12". Each
                ' path is UploadBy\year\MM\dd\ followed by a fixed prefix and the stored name.
                result = Me.UploadBy & "\" & Me.CreateDate.Year.ToString & "\" & Microsoft.VisualBasic.Right("0" & Me.CreateDate.Month.ToString(), 2) & "\" & Microsoft.VisualBasic.Right("0" & Me.CreateDate.Day.ToString(), 2) & "\130x0__" & Me.UploadName
                result = result & "|" & Me.UploadBy & "\" & Me.CreateDate.Year.ToString() & "\" & Microsoft.VisualBasic.Right("0" & Me.CreateDate.Month.ToString(), 2) & "\" & Microsoft.VisualBasic.Right("0" & Me.CreateDate.Day.ToString(), 2) & "\100x0__" & Me.UploadName
                result = result & "|" & Me.UploadBy & "\" & Me.CreateDate.Year.ToString() & "\" & Microsoft.VisualBasic.Right("0" & Me.CreateDate.Month.ToString(), 2) & "\" & Microsoft.VisualBasic.Right("0" & Me.CreateDate.Day.ToString(), 2) & "\475x0__" & Me.UploadName
                result = result & "|" & Me.UploadBy & "\" & Me.CreateDate.Year.ToString() & "\" & Microsoft.VisualBasic.Right("0" & Me.CreateDate.Month.ToString(), 2) & "\" & Microsoft.VisualBasic.Right("0" & Me.CreateDate.Day.ToString(), 2) & "\800x0__" & Me.UploadName
                ' The unprefixed file comes last and is followed by a trailing "|", so splitting
                ' the result on "|" yields five paths and one empty final entry.
                result = result & "|" & Me.UploadBy & "\" & Me.CreateDate.Year.ToString() & "\" & Microsoft.VisualBasic.Right("0" & Me.CreateDate.Month.ToString(), 2) & "\" & Microsoft.VisualBasic.Right("0" & Me.CreateDate.Day.ToString(), 2) & "\" & Me.UploadName & "|"
                objPUpload.DeleteUpload(Me)
            Else
                result = "No Image Selected"
            End If
            da.Close()
            Return result
        End Function
    End Class
End Namespace
