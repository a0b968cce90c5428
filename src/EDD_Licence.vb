' Fetches a licence record by HTTP GET and flattens its top-level JSON properties into
' "name;Value:value" strings. ActivateLicense reuses the CheckLicense path, and any exception ends
' in a message box and a Nothing result.
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Public Class EDD_Licence
    Dim request As System.Net.HttpWebRequest
    Dim response As System.Net.HttpWebResponse = Nothing
    Dim reader As System.IO.StreamReader
    ''' <summary>
    ''' Returns a String array for the two known request kinds and Nothing for any other kind.
    ''' </summary>
    Function EDDLicense(ByVal strRequest As String, ByVal streddURL As String, ByVal strAppName As String, ByVal strLicenceKey As String)
        Try
            Select Case strRequest
                Case "CheckLicense"
                    ' The URL is plain concatenation, so the base URL must supply its own
                    ' separators.
                    request = WebRequest.Create(streddURL + strAppName + strLicenceKey)
                    Response = request.GetResponse()
                    reader = New System.IO.StreamReader(Response.GetResponseStream())
                    Dim rawresponse As String = reader.ReadToEnd()
                    Dim bb As JObject = JObject.Parse(rawresponse)
                    Dim toks As List(Of JToken) = bb.Children.ToList
                    Dim strArry() As String
                    ReDim Preserve strArry(0)
                    Dim i As Integer = 0
                    For Each item As JProperty In toks
                        ' <-- cast to JProperty
                        Dim reader As JsonReader = item.CreateReader

                        ' A property status with value valid becomes "status;Value:valid".
                        strArry(i) = item.Name.ToString & ";Value:" & item.Value.ToString
                        ' Growing after each write leaves one spare empty slot at the end.
                        ReDim Preserve strArry(UBound(strArry) + 1)
                        i += 1
                    Next
                    ' Drops the spare slot, so an empty JSON object gives a zero-length array.
                    ReDim Preserve strArry(UBound(strArry) - 1)
                    Return strArry
                Case "ActivateLicense"
                    request = WebRequest.Create(streddURL + strAppName + strLicenceKey)
                    ' The result is the same as a CheckLicense call with these arguments.
                    Return EDDLicense("CheckLicense", streddURL, strAppName, strLicenceKey)
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            Return Nothing
        End Try

    End Function
End Class
