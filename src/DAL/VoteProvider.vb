' Records a vote for an article through one stored procedure and returns its result as an open
' reader.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Web
Imports FenlaRen.Core.Utilities
Imports System.Security.Cryptography

Namespace DAL

Public Class VoteProvider
    Inherits DataAccess

    Private util As New Common

    Public Function UpVote(ByVal v As BLL.Votes) As SqlDataReader
        Dim parameters(3) As SqlParameter
        ' ArticleID goes out as VarChar(50) here, while the tag procedures send it as Int.
        parameters(0) = New SqlParameter("@ArticleID", SqlDbType.VarChar, 50)
        parameters(0).Value = v.ArticleID
        ' Votes is sent as Float; a Size of 4 has no effect on a fixed-size type.
        parameters(1) = New SqlParameter("@Votes", SqlDbType.Float, 4)
        parameters(1).Value = v.Votes
        parameters(2) = New SqlParameter("@TotalRating", SqlDbType.Int, 4)
        parameters(2).Value = v.TotalRating
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_ArticleVote_Create", parameters)
    End Function

End Class
End Namespace
