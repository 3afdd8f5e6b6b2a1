' Records a vote through the vote provider and saves the resulting totals as a small XML file per
' article.
Imports Microsoft.VisualBasic

Namespace BLL
    Public Class Votes
        Public util As New FenlaRen.Core.Utilities.Common
        Public Property ArticleID As String
        Private _Votes As Decimal
        Public Property Votes() As Decimal
            Get
                Return Me._Votes
            End Get
            Set(ByVal value As Decimal)
                Me._Votes = value
            End Set
        End Property
        Public Property TotalRating As Integer
        Public votePrv As New DAL.VoteProvider

        ''' <summary>
        ''' Uses the first returned row to write Votes and TotalRating into
        ''' Articles/Votes/{ArticleID}.xml under FolderSaveData, overwriting the old file. The file
        ''' is named from the row's ArticleID. No row means nothing is written, and exceptions are
        ''' swallowed.
        ''' </summary>
        Public Sub UpVote()
            Dim sb As New System.Text.StringBuilder
            Try
                Dim rd As SqlClient.SqlDataReader = votePrv.UpVote(Me)
                If rd.Read Then
                    sb.Append("<XML>")
                    sb.Append("<TotalVote>").Append(rd("Votes").ToString()).Append("</TotalVote>")
                    sb.Append("<TotalRate>").Append(rd("TotalRating").ToString()).Append("</TotalRate>")
                    sb.Append("</XML>")

                    Dim writer As New System.IO.StreamWriter(Configs.FolderSaveData & "Articles/Votes/" & rd("ArticleID").ToString() & ".xml", False, System.Text.Encoding.UTF8)
                    writer.Write(sb.ToString())
                    writer.Flush()
                    writer.Close()
                End If
                rd.Close()
            Catch ex As Exception
            Finally
                sb = Nothing
            End Try
        End Sub
    End Class
End Namespace
