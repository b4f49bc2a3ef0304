Imports System.IO
Imports System.Net

''' <summary>
''' Rest and RestHelpers against the stand-in for the licence and asset server, reached through the
''' default web proxy (the setting that http_proxy gives the program).
''' </summary>
Public Class RestTests
    Implements IDisposable

    Private ReadOnly library As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly server As New WebServices.Server(Path.Combine(library, "releases"), library)
    Private ReadOnly proxy As IWebProxy = WebRequest.DefaultWebProxy

    Public Sub New()
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", server.Start(0))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        WebRequest.DefaultWebProxy = proxy
        server.Stop()
        Directory.Delete(library, True)
        If Directory.Exists(App_Data() & "profiles\Library") Then Directory.Delete(App_Data() & "profiles\Library", True)
        If Directory.Exists(App_Data() & "effects\Library") Then Directory.Delete(App_Data() & "effects\Library", True)
    End Sub

    <Fact>
    Public Sub EffectPutIsListedAndFetchedBack()
        Dim effect As RestEffect = Rest.PutEffect(New RestEffect With {.Name = "Chase", .Category = "Movement"})
        Dim stored As RestEffectObject = Rest.PutEffectObject(New RestEffectObject With {.EffectId = effect.EffectId, .Note = "first", .Version = 1, .Payload = "<effect>&</effect>"})

        Dim listed As RestEffect = Rest.GetEffectList().Single(Function(item) item.EffectId = effect.EffectId)
        Assert.Equal("Chase", listed.Name)
        Assert.Equal(stored.EffectObjectId, listed.EffectObjects.Single().EffectObjectId)
        Assert.Equal("<effect>&</effect>", Rest.GetEffect(stored.EffectObjectId).Payload)
    End Sub

    <Fact>
    Public Sub LocalProfileAndEffectAreComparedWithTheLibrary()
        Dim asset As RestAsset = Rest.PutAsset(New RestAsset With {.AssetTypeId = RestAsset.AssetType.Profile, .AssetFormatId = 2, .Name = "Dimmer", .AssetGroup = "Library", .AssetSubGroup = "Test"})
        Directory.CreateDirectory(Path.GetDirectoryName(RestHelpers.PathFromAsset(asset)))
        File.WriteAllText(RestHelpers.PathFromAsset(asset), "dimmer 1")
        ' The file as this machine lists it, and the path that the library builds for it.
        Dim listed As ObjectModel.ReadOnlyCollection(Of String) = RestHelpers.GetLocalAssets(RestAsset.AssetType.Profile)
        Assert.True(RestHelpers.isAssetLocal(RestHelpers.PathFromAsset(asset), listed))
        Dim local As String = listed.Single(Function(f) f.Contains("Library"))
        Rest.PutAssetObject(RestHelpers.PopulateAssetObject(asset))
        Assert.Equal(RestHelpers.MatchType.CurrentMatch, RestHelpers.CompareAsset(Rest.GetAssetList(RestAsset.AssetType.Profile), local).Match)

        File.WriteAllText(local, "dimmer 2")
        Assert.Equal(RestHelpers.MatchType.UnofficialVersion, RestHelpers.CompareAsset(Rest.GetAssetList(RestAsset.AssetType.Profile), local).Match)
        Rest.PutAssetObject(RestHelpers.PopulateAssetObject(asset))
        File.WriteAllText(local, "dimmer 1")
        Assert.Equal(RestHelpers.MatchType.OutdatedMatch, RestHelpers.CompareAsset(Rest.GetAssetList(RestAsset.AssetType.Profile), local).Match)

        Directory.CreateDirectory(App_Data() & "effects\Library")
        File.WriteAllText(App_Data() & "effects\Library\Chase.effect", "")
        Dim effect As RestHelpers.FileMetaData = RestHelpers.CompareAsset(Rest.GetAssetList(RestAsset.AssetType.Effect), RestHelpers.GetLocalAssets(RestAsset.AssetType.Effect).Single(Function(f) f.Contains("Library")))
        Assert.Equal(RestHelpers.MatchType.NotInLibrary, effect.Match)
        Assert.Equal(RestAsset.AssetType.Effect, CType(effect.AssetTypeId, RestAsset.AssetType))
    End Sub

    <Fact>
    Public Sub LicenceServerRefusesTheKey()
        Assert.Equal(RestRegistration.RegistrationResponse.InvalidKey, Rest.Register(Guid.NewGuid()).StatusCode)
    End Sub
End Class
