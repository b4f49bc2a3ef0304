''' <summary>
''' Holds the registration status returned for a key, plus helpers for local asset files.
''' RestHelpers lists asset files on disk, maps a RestAsset to its expected file path, compares a
''' file against the downloaded library by name and MD5 checksum, and builds an upload object from a
''' local file. Effects live under App_Data() effects\SubGroup and profiles under
''' profiles\Group\SubGroup, and the path builders and CompareAsset all depend on that layout.
''' </summary>
Public Class RestRegistration
   Public Property StatusCode As RegistrationResponse
   Public Property Status As String

   Public Enum RegistrationResponse
       NotExecuted = 0
       Success = 1
       InvalidKey = -1
       TooManyUses = -2
   End Enum
End Class

Public Class RestHelpers

   ''' <summary>
   ''' Result of CompareAsset: facts about the file plus the library identifiers and version that
   ''' matched. UsedAssetObjectId is the matching version, and ProperAssetObjectId is the library's
   ''' last one.
   ''' </summary>
   Public Structure FileMetaData
       Public AssetId As Integer
       Public Name As String
       Public Group As String
       Public SubGroup As String
       Public Modified As Date
       Public Checksum As String
       Public UsedAssetObjectId As Integer
       Public ProperAssetObjectId As Integer
       Public Version As Single
       Public Note As String
       Public Description As String
       Public AssetTypeId As Integer
       Public AssetFormatId As Integer
       Public Match As MatchType
   End Structure

   Public Enum MatchType
       CurrentMatch
       UnofficialVersion
       OutdatedMatch
       NotInLibrary

   End Enum

   ''' <summary>
   ''' Compares full, lower-cased paths, so relative forms and case differences still match. An
   ''' empty collection gives False.
   ''' </summary>
   Public Shared Function isAssetLocal(ByVal AssetPath As String, ByVal LocalAssets As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) As Boolean
       For Each asset In LocalAssets
           If IO.Path.GetFullPath(asset).ToLower = IO.Path.GetFullPath(AssetPath).ToLower Then Return True
       Next
       Return False
   End Function
   ''' <summary>
   ''' Searches subdirectories recursively for both the typed extension and .xml. Any type other
   ''' than Effect or Profile returns Nothing.
   ''' </summary>
   Public Shared Function GetLocalAssets(ByVal type As RestAsset.AssetType) As Collections.ObjectModel.ReadOnlyCollection(Of String)
       If type = RestAsset.AssetType.Effect Then
           Return My.Computer.FileSystem.GetFiles(App_Data() & "effects", Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "*.effect", "*.xml")
       ElseIf type = RestAsset.AssetType.Profile Then
           Return My.Computer.FileSystem.GetFiles(App_Data() & "profiles", Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "*.prf", "*.xml")
       End If
       Return Nothing
   End Function

   Public Shared Function PathFromAsset(ByVal asset As RestAsset) As String
       Dim extension As String = ""
       ' Format 1 gives .xml, and format 2 gives .effect for type 1 and .prf otherwise. Any other
       ' format leaves no extension.
       If asset.AssetFormatId = 1 Then
           extension = ".xml"
       ElseIf asset.AssetFormatId = 2 Then
           If asset.AssetTypeId = 1 Then extension = ".effect" Else extension = ".prf"
       End If

       ' Effect paths skip AssetGroup: SubGroup Lights and Name Strobe give effects\Lights\Strobe
       ' plus the extension. An unknown type returns an empty string.
       If asset.AssetTypeId = 1 Then
           Return App_Data() & "effects\" & asset.AssetSubGroup & "\" & asset.Name & extension
       ElseIf asset.AssetTypeId = 2 Then
           Return App_Data() & "profiles\" & asset.AssetGroup & "\" & asset.AssetSubGroup & "\" & asset.Name & extension
       End If
       Return ""
   End Function

   Public Shared Function CompareAsset(ByVal AssetLibrary As List(Of RestAsset), ByVal path As String) As FileMetaData
       Dim retVal As New FileMetaData

       retVal.Name = IO.Path.GetFileNameWithoutExtension(path)
       retVal.Modified = IO.File.GetLastWriteTime(path)
       retVal.Checksum = Rest.GetMD5(path)

       ' Assumes at least three path segments. For ...\profiles\G\S\x.prf, SubGroup is S and Group
       ' is G, while for an effect the Group comes out as effects itself, which also sets the
       ' type.
       Dim Splits = path.Split(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
       retVal.SubGroup = Splits(Splits.Count - 2)
       retVal.Group = Splits(Splits.Count - 3)

       If Splits(Splits.Count - 3).ToLower = "effects" Then
           retVal.AssetTypeId = 1
       Else
           retVal.AssetTypeId = 2
       End If

       Dim fileExtension = IO.Path.GetExtension(path)
       If fileExtension = ".xml" Then
           retVal.AssetFormatId = 1
       ElseIf fileExtension = ".effect" Or fileExtension = ".prf" Then
           retVal.AssetFormatId = 2
       End If

       ' Takes the first library asset whose Name equals the file name exactly, including case,
       ' and expects that asset to have at least one object.
       For Each asset In AssetLibrary
           If asset.Name = retVal.Name Then
               'found thing
               retVal.Description = asset.Description
               retVal.AssetId = asset.AssetId
               retVal.ProperAssetObjectId = asset.AssetObjects(asset.AssetObjects.Count - 1).AssetObjectId
               ' Scans from newest to oldest. A checksum match at the last index is current and an
               ' earlier one is outdated, so with three objects a match at index 1 gives
               ' OutdatedMatch.
               For k = asset.AssetObjects.Count - 1 To 0 Step -1
                   If asset.AssetObjects.Item(k).Checksum.ToUpper = retVal.Checksum.ToUpper Then
                       If k = asset.AssetObjects.Count - 1 Then
                           retVal.Match = MatchType.CurrentMatch
                           retVal.Version = asset.AssetObjects.Item(k).Version
                           retVal.Note = asset.AssetObjects.Item(k).Note
                           retVal.UsedAssetObjectId = asset.AssetObjects.Item(k).AssetObjectId
                           Return retVal
                       Else
                           retVal.Match = MatchType.OutdatedMatch
                           retVal.Version = asset.AssetObjects.Item(k).Version
                           retVal.Note = asset.AssetObjects.Item(k).Note
                           retVal.UsedAssetObjectId = asset.AssetObjects.Item(k).AssetObjectId
                           Return retVal
                       End If
                   End If
               Next
               ' Here the name is known but no version checksum matches, and AssetId, Description
               ' and ProperAssetObjectId are still filled.
               retVal.Match = MatchType.UnofficialVersion
               Return retVal
           End If
       Next

       retVal.Match = MatchType.NotInLibrary
       Return retVal
   End Function

   Public Shared Function PopulateAssetObject(ByVal asset As RestAsset) As RestAssetObject
       Dim retVal As New RestAssetObject
       retVal.AssetId = asset.AssetId
       Dim extension As String = ""
       ' Unlike PathFromAsset, any format other than 1 falls through to the type-based extension
       ' here.
       If asset.AssetFormatId = 1 Then
           extension = ".xml"
       ElseIf asset.AssetTypeId = 1 Then
           extension = ".effect"
       ElseIf asset.AssetTypeId = 2 Then
           extension = ".prf"
       End If

       Dim path As String = ""
       If asset.AssetTypeId = 1 Then
           path = App_Data() & "effects\" & asset.AssetSubGroup & "\" & asset.Name & extension
       ElseIf asset.AssetTypeId = 2 Then
           path = App_Data() & "profiles\" & asset.AssetGroup & "\" & asset.AssetSubGroup & "\" & asset.Name & extension
       End If

       ' With an unknown type the path stays empty, so Payload and Checksum remain Nothing.
       If path.Length > 0 Then
           retVal.Payload = My.Computer.FileSystem.ReadAllText(path)
           retVal.Checksum = Rest.GetMD5(path)
       End If

       ' AssetObjectId, Note and Version are left at their defaults.
       retVal.WorkflowStepId = 1
       Return retVal
   End Function

End Class
