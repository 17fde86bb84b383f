Imports System.IO
Imports System.Net
Imports System.Xml.Linq

Namespace DataSyncService
''' <summary>
''' The XML files of the data folder: {data_path}\{entid}\manifest.xml, the file list of an
''' enterprise's data set as the file server gave it at its last update (filename, path,
''' checksum, filesize per file), and {data_path}\RecentlyUpdated.xml.
''' </summary>
Public Class clsXML
    Implements IDisposable

    ' Remote manifests read by GetRemoteFiles; one becomes the local manifest once its enterprise is updated.
    Private _remote As New Dictionary(Of String, XDocument)

    Private Shared Function ReadFiles(ByVal doc As XDocument, ByVal datapath As String) As DataTable
        Dim dt As New DataTable("files")
        dt.Columns.Add("filename")
        dt.Columns.Add("path")
        dt.Columns.Add("checksum")
        dt.Columns.Add("filesize", GetType(Long))
        dt.Columns.Add("localfile")
        If doc Is Nothing Then Return dt
        For Each f As XElement In doc.Root.Element("files").Elements("file")
            dt.Rows.Add(f.Element("filename").Value, f.Element("path").Value, f.Element("checksum").Value, CLng(f.Element("filesize").Value), $"{datapath}\{f.Element("path").Value}\{Path.GetFileName(f.Element("filename").Value)}")
        Next
        Return dt
    End Function

    ''' <summary>
    ''' The files of the last update with the MD5 of the file on disk ("" when it is missing). An
    ''' archive is unpacked and deleted after its download, so it keeps the manifest's checksum
    ''' unless its download failed (".err").
    ''' </summary>
    Public Function GetLocalFiles(ByVal entid As String, ByVal data_path As String) As DataTable
        Dim manifest As String = $"{data_path}\{entid}\manifest.xml"
        Dim dt As DataTable = ReadFiles(If(File.Exists(manifest), XDocument.Load(manifest), Nothing), data_path)
        For Each r As DataRow In dt.Rows
            Dim localfile As String = r("localfile")
            Dim isArchive As Boolean = {".7z", ".zip"}.Contains(Path.GetExtension(localfile).ToLower)
            If File.Exists(localfile) OrElse Not isArchive OrElse File.Exists(localfile & ".err") Then r("checksum") = GetMD5(localfile)
        Next
        Return dt
    End Function

    Public Function GetRemoteFiles(ByVal entid As String) As DataTable
        Dim linktype As String = If(My.MySettings.Default.useTestServers, "dev/data", "data")
        Using client As New WebClient
            Dim doc As XDocument = XDocument.Parse(client.DownloadString($"{s3_server}/{linktype}/{entid}/{EnterpriseHash(entid)}/manifest.xml"))
            _remote(entid) = doc
            Return ReadFiles(doc, data_path)
        End Using
    End Function

    ''' <summary>
    ''' Local files of the last update that the remote list no longer holds.
    ''' </summary>
    Public Function GetDeleteFiles(ByVal local As DataTable, ByVal remote As DataTable) As List(Of String)
        Dim remotefiles = remote.Rows.Cast(Of DataRow)().Select(Function(r) r("localfile").ToString.ToLower).ToList
        Return local.Rows.Cast(Of DataRow)().Select(Function(r) r("localfile").ToString).Where(Function(f) Not remotefiles.Contains(f.ToLower)).ToList
    End Function

    ''' <summary>
    ''' Remote files whose checksum differs from the local one, or that have none locally.
    ''' </summary>
    Public Function GetComparedFiles(ByVal local As DataTable, ByVal remote As DataTable) As DataTable
        Dim compared As DataTable = remote.Clone
        For Each r As DataRow In remote.Rows
            If Not local.Rows.Cast(Of DataRow)().Any(Function(l) String.Equals(l("localfile"), r("localfile"), StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(l("checksum"), r("checksum"), StringComparison.OrdinalIgnoreCase)) Then
                compared.ImportRow(r)
            End If
        Next
        Return compared
    End Function

    ''' <summary>
    ''' Records the update of an enterprise. When its data set was read from the server, that file
    ''' list becomes the local manifest.
    ''' </summary>
    Public Sub AddEnterpriseRecentlyUpdatedXML(ByVal entid As String, ByVal entcode As String, ByVal entname As String, ByVal machineName As String)
        If _remote.ContainsKey(entid) Then
            Directory.CreateDirectory($"{data_path}\{entid}")
            _remote(entid).Save($"{data_path}\{entid}\manifest.xml")
            _remote.Remove(entid)
        End If
        AddRecentlyUpdated(<enterprise id=<%= entid %> code=<%= entcode %> name=<%= entname %> machine=<%= machineName %> updated=<%= DateTime.Now.ToString %>/>)
    End Sub

    Public Sub AddCatalogRecentlyUpdatedXML(ByVal entid As String, ByVal catid As String, ByVal catcode As String, ByVal catname As String, ByVal dbfile As String, ByVal updatedAt As String)
        AddRecentlyUpdated(<catalog id=<%= catid %> entid=<%= entid %> code=<%= catcode %> name=<%= catname %> dbfile=<%= dbfile %> updated=<%= updatedAt %>/>)
    End Sub

    ''' <summary>
    ''' Replaces the entry of the same kind and id.
    ''' </summary>
    Private Sub AddRecentlyUpdated(ByVal item As XElement)
        Dim myfile As String = $"{data_path}\RecentlyUpdated.xml"
        Dim doc As XDocument = If(File.Exists(myfile), XDocument.Load(myfile), New XDocument(<RecentlyUpdated/>))
        doc.Root.Elements(item.Name).Where(Function(e) e.@id = item.@id).Remove()
        doc.Root.Add(item)
        doc.Save(myfile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _remote.Clear()
    End Sub
End Class
End Namespace
