Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>The generic and brand look-up of the drug allergy entry row (Script/AutoCompletes.js), from the
    ''' hospital's drug list: ?term=… answers the generics whose name holds the term; with &amp;generic=code,
    ''' the brands of that generic whose name holds it. JSON: [{"code": …, "name": …}, …].</summary>
    Public Class DrugLookupHandler
        Implements IHttpHandler

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim term As String = If(context.Request("term"), "")
            Dim generic As String = context.Request("generic")
            Dim matches As DataTable = If(generic Is Nothing,
                DataAccess.Table("SELECT GenericCode AS code, GenericName AS name FROM Generic WHERE GenericName LIKE '%' || @p0 || '%' ORDER BY GenericName LIMIT 20", term),
                DataAccess.Table("SELECT ItemCode AS code, ItemName AS name FROM Brand WHERE GenericCode = @p0 AND ItemName LIKE '%' || @p1 || '%' ORDER BY ItemName LIMIT 20", generic, term))
            Dim rows = matches.Rows.Cast(Of DataRow)().Select(Function(r) New Dictionary(Of String, String) From {{"code", CStr(r("code"))}, {"name", CStr(r("name"))}})
            context.Response.ContentType = "application/json"
            context.Response.Write(New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(rows.ToList()))
        End Sub
    End Class
End Namespace
