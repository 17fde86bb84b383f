' Builds a catalog record by filtering in-memory DataTables on ids given as strings. The two-id
' constructor takes catalog fields from one matching row and enterprise fields from the ent_remote
' table. The one-id constructor fills only the enterprise fields. Any field whose lookup finds no
' row stays Nothing.
Namespace DataSyncService
Public Class PMCatalog
    Public Property EntId As String
    Public Property EntCode As String
    Public Property EntName As String
    Public Property CatId As String
    Public Property CatCode As String
    Public Property Version As String
    Public Property CatName As String
    Public Property Status As String

    Public Sub New(_EntId As String, _CatId As String)
        EntId = _EntId
        CatId = _CatId
        Dim dr() As System.Data.DataRow
        ' Catalog id "0" is looked up in the status table, and any other id in main_dt. Both ids
        ' go unquoted into the filter expression, so they must be numeric text.
        If CatId = "0" Then
            dr = ds.status.Select(String.Format("CAT_ID={0} AND ENT_ID={1}", CatId, EntId))
        Else
            dr = ds.main_dt.Select(String.Format("CAT_ID={0} AND ENT_ID={1}", CatId, EntId))
        End If

        Dim dr1() As System.Data.DataRow = ds.ent_remote.Select(String.Format("ID={0}", EntId))
        ' A nonzero Length counts as True here. Only the first matching row is read.
        If dr1.Length Then
            EntCode = dr1.FirstOrDefault()("ENT_CODE").ToString()
            EntName = dr1.FirstOrDefault()("ENT_NAME").ToString()
        End If

        ' If no catalog row matches, CatCode, CatName, Version and Status stay Nothing.
        If dr.Length Then
            CatCode = dr.FirstOrDefault()("CAT_CODE").ToString()
            CatName = dr.FirstOrDefault()("CAT_NAME").ToString()
            Version = dr.FirstOrDefault()("VER").ToString()
            Status = dr.FirstOrDefault()("status").ToString()
        End If
    End Sub

    ''' <summary>
    ''' Fills only the enterprise fields. The catalog fields stay Nothing.
    ''' </summary>
    Public Sub New(_EntId As String)
        EntId = _EntId

        Dim dr() As System.Data.DataRow = ds.ent_remote.Select(String.Format("ID={0}", EntId))
        If dr.Length Then
            EntCode = dr.FirstOrDefault()("ENT_CODE").ToString()
            EntName = dr.FirstOrDefault()("ENT_NAME").ToString()
        End If
    End Sub
End Class
End Namespace
