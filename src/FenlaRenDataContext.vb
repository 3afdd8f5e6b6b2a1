' A LINQ to SQL data context that maps a set of entity tables and stored procedures through
' attributes. Queries on the table properties are built against the shared attribute mapping and
' run only when enumerated. Changes to entities taken from these tables are tracked by the same
' context instance until SubmitChanges. Each stored-procedure wrapper passes its own method
' metadata to ExecuteMethodCall, so the attributes on that method decide the procedure name,
' parameter names and SQL types. Row-returning procedures come back as ISingleResult, and the
' others come back as an Integer return code.
Imports System.Data.Common
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Configuration

''' <summary>
''' The Database attribute supplies the database name that the attribute mapping model uses for this
''' context type.
''' </summary>
<Database(Name:="MelnovelBlog2dot0")>  _
Public Class FenlaRenDataContext
    Inherits System.Data.Linq.DataContext
    
    ''' <summary>
    ''' Shared across every instance built by the constructors that take no mapping argument, so the
    ''' attribute model for this type is read once and then reused.
    ''' </summary>
    Private Shared mappingSource As MappingSource = New AttributeMappingSource
    
    Public Sub New()
        ' Needs a connection string named MelnovelDBConnectionString in config; if it is missing,
        ' the lookup returns Nothing and reading ConnectionString throws.
        MyBase.New(System.Configuration.ConfigurationManager.ConnectionStrings("MelnovelDBConnectionString").ConnectionString, mappingSource)
    End Sub
    
    ''' <summary>
    ''' Takes a ready connection string instead of reading configuration, and still uses the shared
    ''' attribute mapping.
    ''' </summary>
    Public Sub New(ByVal connection As String)
        MyBase.New(connection, mappingSource)
    End Sub
    
    ''' <summary>
    ''' Runs against a connection object the caller already holds, with the shared attribute
    ''' mapping.
    ''' </summary>
    Public Sub New(ByVal connection As System.Data.IDbConnection)
        MyBase.New(connection, mappingSource)
    End Sub
    
    ''' <summary>
    ''' Inside this constructor the parameter hides the shared field, so the caller's mapping source
    ''' is the one passed on and the shared one is ignored.
    ''' </summary>
    Public Sub New(ByVal connection As String, ByVal mappingSource As MappingSource)
        MyBase.New(connection, mappingSource)
    End Sub
    
    Public Sub New(ByVal connection As System.Data.IDbConnection, ByVal mappingSource As MappingSource)
        MyBase.New(connection, mappingSource)
    End Sub
    
    ''' <summary>
    ''' GetTable returns this context's table for the entity type. Queries built on it run only when
    ''' enumerated, and inserts or deletes made through it are sent on SubmitChanges.
    ''' </summary>
    Public ReadOnly Property ArticleCategories() As Table(Of ArticleCategory)
        Get
            Return Me.GetTable(Of ArticleCategory)
        End Get
    End Property
    
    Public ReadOnly Property Articles() As Table(Of Article)
        Get
            Return Me.GetTable(Of Article)
        End Get
    End Property
    
    Public ReadOnly Property ArticleVotes() As Table(Of ArticleVote)
        Get
            Return Me.GetTable(Of ArticleVote)
        End Get
    End Property
    
    Public ReadOnly Property TempArticleCats() As Table(Of TempArticleCat)
        Get
            Return Me.GetTable(Of TempArticleCat)
        End Get
    End Property
    
    Public ReadOnly Property TempLinkCats() As Table(Of TempLinkCat)
        Get
            Return Me.GetTable(Of TempLinkCat)
        End Get
    End Property
    
    Public ReadOnly Property Links() As Table(Of Link)
        Get
            Return Me.GetTable(Of Link)
        End Get
    End Property
    
    Public ReadOnly Property LinkCategories() As Table(Of LinkCategory)
        Get
            Return Me.GetTable(Of LinkCategory)
        End Get
    End Property
    
    Public ReadOnly Property Pages() As Table(Of Page)
        Get
            Return Me.GetTable(Of Page)
        End Get
    End Property
    
    Public ReadOnly Property TagArticles() As Table(Of TagArticle)
        Get
            Return Me.GetTable(Of TagArticle)
        End Get
    End Property
    
    Public ReadOnly Property Tags() As Table(Of Tag)
        Get
            Return Me.GetTable(Of Tag)
        End Get
    End Property
    
    Public ReadOnly Property Comments() As Table(Of Comment)
        Get
            Return Me.GetTable(Of Comment)
        End Get
    End Property
    
    ''' <summary>
    ''' Same pattern as the other table properties: the entity class's own Table attribute decides
    ''' which database table this maps to.
    ''' </summary>
    Public ReadOnly Property tbl_Configs() As Table(Of tbl_Config)
        Get
            Return Me.GetTable(Of tbl_Config)
        End Get
    End Property
    
    Public ReadOnly Property Melnovel_tblUsers() As Table(Of Melnovel_tblUser)
        Get
            Return Me.GetTable(Of Melnovel_tblUser)
        End Get
    End Property
    
    ''' <summary>
    ''' MethodInfo.GetCurrentMethod hands this method's own metadata to ExecuteMethodCall. The
    ''' FunctionAttribute names the procedure and each Parameter attribute maps one argument, so the
    ''' arguments must follow the declared parameter order. A Nothing argument is sent as SQL NULL.
    ''' The returned ISingleResult can be enumerated only once, so callers that need the rows twice
    ''' must copy them, for example with ToList.
    ''' </summary>
    <FunctionAttribute(Name:="dbo.Melnovel_Article_GetByCat")>  _
    Public Function Melnovel_Article_GetByCat(<Parameter(Name:="CatID", DbType:="Int")> ByVal catID As System.Nullable(Of Integer), <Parameter(Name:="SiteID", DbType:="Int")> ByVal siteID As System.Nullable(Of Integer)) As ISingleResult(Of Melnovel_Article_GetByCatResult)
        Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), catID, siteID)
        Return CType(result.ReturnValue,ISingleResult(Of Melnovel_Article_GetByCatResult))
    End Function
    
    ''' <summary>
    ''' Same call pattern as the category lookup, with TagID taking the place of CatID. The rows
    ''' come back as the tag-specific result type.
    ''' </summary>
    <FunctionAttribute(Name:="dbo.Melnovel_Article_GetByTag")>  _
    Public Function Melnovel_Article_GetByTag(<Parameter(Name:="TagID", DbType:="Int")> ByVal tagID As System.Nullable(Of Integer), <Parameter(Name:="SiteID", DbType:="Int")> ByVal siteID As System.Nullable(Of Integer)) As ISingleResult(Of Melnovel_Article_GetByTagResult)
        Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), tagID, siteID)
        Return CType(result.ReturnValue,ISingleResult(Of Melnovel_Article_GetByTagResult))
    End Function
    
    ''' <summary>
    ''' Only SiteID is passed here. The SQL procedure's body decides which rows come back for a
    ''' given site.
    ''' </summary>
    <FunctionAttribute(Name:="dbo.Melnovel_Article_Get")>  _
    Public Function Melnovel_Article_Get(<Parameter(Name:="SiteID", DbType:="Int")> ByVal siteID As System.Nullable(Of Integer)) As ISingleResult(Of Melnovel_Article_GetResult)
        Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), siteID)
        Return CType(result.ReturnValue,ISingleResult(Of Melnovel_Article_GetResult))
    End Function
    
    ''' <summary>
    ''' KeyWord is sent as NVarChar(1000), while CatID and SiteID are nullable. Arguments are passed
    ''' in the order KeyWord, CatID, SiteID to match the declared parameters.
    ''' </summary>
    <FunctionAttribute(Name:="dbo.Melnovel_Article_Find")>  _
    Public Function Melnovel_Article_Find(<Parameter(Name:="KeyWord", DbType:="NVarChar(1000)")> ByVal keyWord As String, <Parameter(Name:="CatID", DbType:="Int")> ByVal catID As System.Nullable(Of Integer), <Parameter(Name:="SiteID", DbType:="Int")> ByVal siteID As System.Nullable(Of Integer)) As ISingleResult(Of Melnovel_Article_FindResult)
        Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), keyWord, catID, siteID)
        Return CType(result.ReturnValue,ISingleResult(Of Melnovel_Article_FindResult))
    End Function
    
    ''' <summary>
    ''' UserName is declared as VarChar(30), not NVarChar, so it is sent as a non-Unicode string.
    ''' </summary>
    <FunctionAttribute(Name:="dbo.Melnovel_Article_GetByUser")>  _
    Public Function Melnovel_Article_GetByUser(<Parameter(Name:="UserName", DbType:="VarChar(30)")> ByVal userName As String, <Parameter(Name:="SiteID", DbType:="Int")> ByVal siteID As System.Nullable(Of Integer)) As ISingleResult(Of Melnovel_Article_GetByUserResult)
        Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), userName, siteID)
        Return CType(result.ReturnValue,ISingleResult(Of Melnovel_Article_GetByUserResult))
    End Function
    
    ''' <summary>
    ''' Three filters are sent in this order: AddedBy as NVarChar(50), PageID as a VarChar(30)
    ''' string, and ArticleId as a nullable Int.
    ''' </summary>
    <FunctionAttribute(Name:="dbo.Melnovel_Comments_GetByEmail")>  _
    Public Function Melnovel_Comments_GetByEmail(<Parameter(Name:="AddedBy", DbType:="NVarChar(50)")> ByVal addedBy As String, <Parameter(Name:="PageID", DbType:="VarChar(30)")> ByVal pageID As String, <Parameter(Name:="ArticleId", DbType:="Int")> ByVal articleId As System.Nullable(Of Integer)) As ISingleResult(Of Melnovel_Comments_GetByEmailResult)
        Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), addedBy, pageID, articleId)
        Return CType(result.ReturnValue,ISingleResult(Of Melnovel_Comments_GetByEmailResult))
    End Function
    
    ''' <summary>
    ''' With an Integer return type, ReturnValue holds the procedure's return code, not rows. If
    ''' ReturnValue is Nothing, the VB CType conversion to Integer yields 0.
    ''' </summary>
    <FunctionAttribute(Name:="dbo.Melnovel_Article_UpdateCount")>  _
    Public Function Melnovel_Article_UpdateCount(<Parameter(Name:="ArticleID", DbType:="Int")> ByVal articleID As System.Nullable(Of Integer)) As Integer
        Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), articleID)
        Return CType(result.ReturnValue,Integer)
    End Function
    
    ''' <summary>
    ''' Name is limited to VarChar(10), and Type selects which counter the procedure changes. This
    ''' method and Melnovel_PostCount_Substract must receive the same Name and Type to stay paired.
    ''' </summary>
    <FunctionAttribute(Name:="dbo.Melnovel_PostCount_Update")>  _
    Public Function Melnovel_PostCount_Update(<Parameter(Name:="Name", DbType:="VarChar(10)")> ByVal name As String, <Parameter(Name:="Type", DbType:="Int")> ByVal type As System.Nullable(Of Integer)) As Integer
        ' The argument order is name, then type, matching the Parameter attributes on the
        ' signature.
        Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), name, type)
        Return CType(result.ReturnValue,Integer)
    End Function
    
    ''' <summary>
    ''' The signature and call pattern match Melnovel_PostCount_Update. The result is likewise the
    ''' procedure's integer return code, or 0 when it is Nothing.
    ''' </summary>
    <FunctionAttribute(Name:="dbo.Melnovel_PostCount_Substract")>  _
    Public Function Melnovel_PostCount_Substract(<Parameter(Name:="Name", DbType:="VarChar(10)")> ByVal name As String, <Parameter(Name:="Type", DbType:="Int")> ByVal type As System.Nullable(Of Integer)) As Integer
        Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), name, type)
        Return CType(result.ReturnValue,Integer)
    End Function
    
    ''' <summary>
    ''' Year and Month are passed as VarChar(10) strings, not numbers, so a caller holding a date
    ''' must format those parts as text. SiteID and TimeLine are nullable Int parameters.
    ''' </summary>
    <FunctionAttribute(Name:="dbo.Melnovel_Article_Archive")>  _
    Public Function Melnovel_Article_Archive(<Parameter(Name:="Year", DbType:="VarChar(10)")> ByVal year As String, <Parameter(Name:="Month", DbType:="VarChar(10)")> ByVal month As String, <Parameter(Name:="SiteID", DbType:="Int")> ByVal siteID As System.Nullable(Of Integer), <Parameter(Name:="TimeLine", DbType:="Int")> ByVal timeLine As System.Nullable(Of Integer)) As ISingleResult(Of Melnovel_Article_ArchiveResult)
        Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), year, month, siteID, timeLine)
        Return CType(result.ReturnValue,ISingleResult(Of Melnovel_Article_ArchiveResult))
    End Function
    
    ''' <summary>
    ''' Takes only SiteID and returns its rows through the same single-use ISingleResult as the
    ''' other row-returning procedures.
    ''' </summary>
    <FunctionAttribute(Name:="dbo.Melnovel_GetAllPage")>  _
    Public Function Melnovel_GetAllPage(<Parameter(Name:="SiteID", DbType:="Int")> ByVal siteID As System.Nullable(Of Integer)) As ISingleResult(Of Melnovel_GetAllPageResult)
        Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), siteID)
        Return CType(result.ReturnValue,ISingleResult(Of Melnovel_GetAllPageResult))
    End Function
End Class
