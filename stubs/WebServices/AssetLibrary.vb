' Stand-in for the vendor's licence and asset server (http://api.example/valnevo/), which
' 003_Valnevo's Rest.vb reads with RestSharp: every answer is a JSON list under "results".
' registration.json always refuses the key (InvalidKey). The asset library keeps what is put to it
' in a folder, one JSON file per record:
'
'     <library>/assets/<AssetId>.json      <library>/assetobjects/<AssetObjectId>.json
'     <library>/effects/<EffectId>.json    <library>/effectobjects/<EffectObjectId>.json
'
' and lists each asset (or effect) with the summaries of its objects, oldest first.
Imports System.IO
Imports System.Web.Script.Serialization

Public Class AssetLibrary
    ' For each kind of record: its resource, its id, the resource of its objects, their id, and the
    ' list of object summaries that a listed record carries.
    Private Shared ReadOnly Kinds As String()() = {
        New String() {"assets", "AssetId", "assetobjects", "AssetObjectId", "AssetObjects"},
        New String() {"effects", "EffectId", "effectobjects", "EffectObjectId", "EffectObjects"}}

    Private ReadOnly folder As String
    Private ReadOnly json As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Public Sub New(ByVal libraryFolder As String)
        folder = Path.GetFullPath(libraryFolder)
        Directory.CreateDirectory(folder)
    End Sub

    ''' <summary>
    ''' resource is the path after /valnevo/ (assets.json, assetobjects/3.json, …).
    ''' </summary>
    Public Function Answer(ByVal method As String, ByVal resource As String, ByVal query As Dictionary(Of String, String), ByVal form As Dictionary(Of String, String)) As Reply
        If resource = "registration.json" Then
            Return Results({New Dictionary(Of String, Object) From {{"StatusCode", -1}, {"Status", "Invalid key"}}})
        End If

        SyncLock folder
            For Each kind In Kinds
                If resource = kind(0) & ".json" AndAlso method = "GET" Then
                    Return Results(From record In Load(kind(0))
                                   Where Not query.ContainsKey("type") OrElse Field(record, "AssetTypeId") = query("type")
                                   Select WithObjects(record, kind))
                ElseIf resource = kind(0) & ".json" AndAlso method = "PUT" Then
                    form.Remove(kind(4))
                    Return Results({WithObjects(Save(kind(0), kind(1), form), kind)})
                ElseIf resource = kind(2) & ".json" AndAlso method = "PUT" Then
                    form("TimeCreated") = Date.UtcNow.ToString("s")
                    Return Results({Save(kind(2), kind(3), form)})
                ElseIf resource.StartsWith(kind(2) & "/") AndAlso method = "GET" Then
                    Dim file As String = Path.Combine(folder, kind(2), Path.GetFileName(resource))
                    If Not IO.File.Exists(file) Then Return Results({}, 404)
                    Return Results({Read(file)})
                End If
            Next
        End SyncLock
        Return Results({}, 404)
    End Function

    ''' <summary>
    ''' Stores the fields put, under the id they name when that record exists, else under a new id.
    ''' </summary>
    Private Function Save(ByVal resource As String, ByVal idField As String, ByVal form As Dictionary(Of String, String)) As Dictionary(Of String, Object)
        Dim ids As List(Of Integer) = Load(resource).Select(Function(record) CInt(record(idField))).ToList()
        Dim id As Integer
        If Not (form.ContainsKey(idField) AndAlso Integer.TryParse(form(idField), id) AndAlso ids.Contains(id)) Then
            id = If(ids.Count > 0, ids.Max(), 0) + 1
        End If
        Dim saved As Dictionary(Of String, Object) = form.ToDictionary(Function(field) field.Key, Function(field) CObj(field.Value))
        saved(idField) = id
        Directory.CreateDirectory(Path.Combine(folder, resource))
        File.WriteAllText(Path.Combine(folder, resource, id & ".json"), json.Serialize(saved))
        Return saved
    End Function

    ''' <summary>
    ''' The records of a resource in the order of their ids.
    ''' </summary>
    Private Function Load(ByVal resource As String) As List(Of Dictionary(Of String, Object))
        Dim records As String = Path.Combine(folder, resource)
        If Not Directory.Exists(records) Then Return New List(Of Dictionary(Of String, Object))
        Return (From file In Directory.GetFiles(records, "*.json")
                Order By CInt(Path.GetFileNameWithoutExtension(file))
                Select Read(file)).ToList()
    End Function

    Private Function Read(ByVal file As String) As Dictionary(Of String, Object)
        Return json.Deserialize(Of Dictionary(Of String, Object))(IO.File.ReadAllText(file))
    End Function

    ''' <summary>
    ''' Adds to a record the summaries (id, note, version, checksum) of the objects that name it.
    ''' </summary>
    Private Function WithObjects(ByVal record As Dictionary(Of String, Object), ByVal kind As String()) As Dictionary(Of String, Object)
        record(kind(4)) = (From item In Load(kind(2))
                           Where Field(item, kind(1)) = Field(record, kind(1))
                           Select {kind(3), "Note", "Version", "Checksum"}.Where(AddressOf item.ContainsKey).ToDictionary(Function(key) key, Function(key) item(key))).ToList()
        Return record
    End Function

    Private Shared Function Field(ByVal record As Dictionary(Of String, Object), ByVal name As String) As String
        Return If(record.ContainsKey(name), CStr(record(name)), "")
    End Function

    Private Function Results(ByVal records As IEnumerable(Of Dictionary(Of String, Object)), Optional ByVal status As Integer = 200) As Reply
        Return New Reply(status, "application/json", json.Serialize(New Dictionary(Of String, Object) From {{"results", records.ToList()}}))
    End Function
End Class
