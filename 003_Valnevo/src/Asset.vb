''' <summary>
''' Data shapes for assets exchanged through the Rest class. A RestAsset carries its metadata and a
''' list of version summaries, each object carries payload text, and the profile classes mirror the
''' same layout. The AssetType values 1 and 2 match the numeric AssetTypeId tests in RestHelpers,
''' where 1 is an effect and 2 a profile.
''' </summary>
Public Class RestAsset
   Public Enum AssetType
       Effect = 1
       Profile = 2
   End Enum

   Public Property AssetId As Integer
   Public Property AssetTypeId As Integer
   Public Property AssetFormatId As Integer
   Public Property Name As String
   Public Property AssetGroup As String
   Public Property AssetSubGroup As String
   Public Property Description As String
   ''' <summary>
   ''' Summaries are kept in stored order. CompareAsset treats the last element as the current
   ''' version, so reordering this list changes which files count as current.
   ''' </summary>
   Public Property AssetObjects As List(Of RestAssetObjectSummary)

   Public Selected As Boolean
   Public State As String
End Class

Public Class RestAssetObjectSummary
   Public Property AssetObjectId As Integer
   Public Property Note As String
   Public Property Version As Single
   Public Property Checksum As String
End Class

Public Class RestAssetObject
   Public Property AssetObjectId As Integer
   Public Property AssetId As Integer
   Public Property Note As String
   Public Property Version As Single
   Public Property Checksum As String
   Public Property TimeCreated As String
   Public Property WorkflowStepId As Integer
   Public Property Payload As String
End Class

Public Class RestProfile
   Inherits RestAsset
   Public Property ProfileId As Integer
   Public Property ProfileTypeId As Integer
   Public Property Manufacturer As String
   Public Property Model As String
   Public Property ProfileObjects As List(Of RestProfileObjectSummary)
End Class

Public Class RestProfileObjectSummary
   Public Property ProfileObjectId As Integer
   Public Property Note As String
   Public Property Version As Single
   Public Property Checksum As String
End Class

Public Class RestProfileObject
   Public Property ProfileObjectId As Integer
   Public Property ProfileId As Integer
   Public Property Note As String
   Public Property Version As Single
   Public Property Checksum As String
   ''' <summary>
   ''' TimeCreated is a Date here but a String on RestAssetObject.
   ''' </summary>
   Public Property TimeCreated As Date
   Public Property WorkflowStepId As Integer
   Public Property Payload As String
End Class
