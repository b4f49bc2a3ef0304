Imports RestSharp
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Each call builds its own RestClient on the shared base path, unwraps the JSON under the results
''' element and deserializes it as a list. Methods that return one item take the first element, so
''' they throw when the list is empty or absent.
''' </summary>
Public Class Rest
   Private Const apiPath As String = "http://api.example/valnevo/"
   Public Shared Function GetAssetList(ByVal type As RestAsset.AssetType) As List(Of RestAsset)
       Dim client As New RestClient(apiPath)
       Dim request As New RestRequest("assets.json", Method.GET)
       ' The enum is sent as its number, for example Effect becomes type=1.
       request.AddQueryParameter("type", CInt(type).ToString)
       request.RootElement = "results"
       Dim response = client.Execute(Of List(Of RestAsset))(request)
       Return response.Data
   End Function

   Public Shared Function GetAssetObject(ByVal AssetObjectId As Integer) As RestAssetObject
       Dim client As New RestClient(apiPath)
       Dim request As New RestRequest("assetobjects/{id}.json", Method.GET)
       ' Fills the {id} placeholder, so 42 gives assetobjects/42.json.
       request.AddUrlSegment("id", AssetObjectId.ToString)
       request.RootElement = "results"
       Dim response = client.Execute(Of List(Of RestAssetObject))(request)
       ' Returns only the first object, even if several came back.
       Return response.Data.Item(0)
   End Function

   Public Shared Function PutAsset(ByVal Asset As RestAsset) As RestAsset
       Dim client As New RestClient(apiPath)
       Dim request As New RestRequest("assets.json", Method.PUT)
       ' The asset's public properties become request parameters, and the first asset in the reply
       ' is returned rather than the argument.
       request.AddObject(Asset)
       request.RootElement = "results"
       Dim response = client.Execute(Of List(Of RestAsset))(request)
       Return response.Data(0)
   End Function
   Public Shared Function PutAssetObject(ByVal AssetObject As RestAssetObject) As RestAssetObject
       Dim client As New RestClient(apiPath)
       Dim request As New RestRequest("assetobjects.json", Method.PUT)
       request.AddObject(AssetObject)
       request.RootElement = "results"
       Dim response = client.Execute(Of List(Of RestAssetObject))(request)
       Return response.Data(0)
   End Function
   ''' <summary>
   ''' Sends the Guid in its default hyphenated text form as the key query value.
   ''' </summary>
   Public Shared Function Register(ByVal key As Guid) As RestRegistration
       Dim client As New RestClient(apiPath)
       Dim request As New RestRequest("registration.json", Method.GET)
       request.AddQueryParameter("key", key.ToString)
       request.RootElement = "results"
       Dim response = client.Execute(Of List(Of RestRegistration))(request)
       Return response.Data(0)
   End Function
   ''' <summary>
   ''' Follows the same list pattern as GetAssetList but on the effects endpoint, with no type
   ''' filter.
   ''' </summary>
   Public Shared Function GetEffectList() As List(Of RestEffect)
       Dim client As New RestClient(apiPath)
       Dim request As New RestRequest("effects.json", Method.GET)
       request.RootElement = "results"
       Dim response = client.Execute(Of List(Of RestEffect))(request)
       Return response.Data
   End Function

   Public Shared Function GetEffect(ByVal effectObjectId As Integer) As RestEffectObject
       Dim client As New RestClient(apiPath)
       Dim request As New RestRequest("effectobjects/{id}.json", Method.GET)
       request.AddUrlSegment("id", effectObjectId.ToString)
       request.RootElement = "results"
       Dim response = client.Execute(Of List(Of RestEffectObject))(request)
       Return response.Data.Item(0)
   End Function
   ''' <summary>
   ''' Sends the effect's properties and returns the first effect in the reply.
   ''' </summary>
   Public Shared Function PutEffect(ByVal effect As RestEffect) As RestEffect
       Dim client As New RestClient(apiPath)
       Dim request As New RestRequest("effects.json", Method.PUT)
       request.AddObject(effect)
       request.RootElement = "results"
       Dim response = client.Execute(Of List(Of RestEffect))(request)
       Return response.Data.Item(0)
   End Function
   Public Shared Function PutEffectObject(ByVal effectObject As RestEffectObject) As RestEffectObject
       Dim client As New RestClient(apiPath)
       Dim request As New RestRequest("effectobjects.json", Method.PUT)
       request.AddObject(effectObject)
       request.RootElement = "results"
       Dim response = client.Execute(Of List(Of RestEffectObject))(request)
       Return response.Data.Item(0)
   End Function
   ''' <summary>
   ''' Hashes the UTF-8 bytes of the file's decoded text, not its raw bytes, so files holding the
   ''' same text in different encodings give the same hash. CompareAsset upper-cases both sides
   ''' before comparing.
   ''' </summary>
   Public Shared Function GetMD5(ByVal filePath As String) As String
       Dim MD5Hash As New MD5CryptoServiceProvider

       Dim ByteSourceText() As Byte = System.Text.Encoding.UTF8.GetBytes(My.Computer.FileSystem.ReadAllText(filePath))
       Dim ByteHash() As Byte
       Dim OutText As New StringBuilder

       'compute the hash
       MD5Hash.ComputeHash(ByteSourceText)

       'retrieve the hash value
       ByteHash = MD5Hash.Hash

       'loop through each byte of the hashed data 
       'and format each one as a hexadecimal string
       Dim b As Byte
       ' X2 pads each byte to two upper-case hex digits, for example 10 becomes 0A, giving 32
       ' characters for the 16-byte digest.
       For Each b In ByteHash
           OutText.Append(String.Format("{0:X2}", b))
       Next

       Return OutText.ToString
   End Function
End Class
