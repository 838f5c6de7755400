Imports Newtonsoft.Json.Linq

Namespace Zenvitor.CommUtilities
Partial Public Class CommProduct
    ''' <summary>
    ''' Maps the product id's string form to a map from language code to the item info that first
    ''' claimed that language.
    ''' </summary>
    Private Shared m_product_detail_info As Dictionary(Of String, Dictionary(Of String, CommProductInfo))
    Private Shared m_product_id_identify_map As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Holds the raw product token per id; once this map exists, the resource is not read again.
    ''' </summary>
    Private Shared m_product_id_items_map As Dictionary(Of Integer, Object)
    Private Shared m_syncLock_InitProductInfo As New Object

    Private Shared Sub InitProductInfo()
        Try
            SyncLock m_syncLock_InitProductInfo
                If m_product_detail_info Is Nothing Then
                    m_product_detail_info = New Dictionary(Of String, Dictionary(Of String, CommProductInfo))
                End If
                If m_product_id_identify_map Is Nothing Then
                    m_product_id_identify_map = New Dictionary(Of Integer, String)
                End If
                ' The map is assigned before parsing starts, so if parsing throws, later calls do
                ' not retry and the maps keep whatever was already added.
                If m_product_id_items_map Is Nothing Then
                    m_product_id_items_map = New Dictionary(Of Integer, Object)
                    Dim products As JArray = CType(JObject.Parse(Utils.GetStringFromStream(Utils.GetResource("productinfo.json", Nothing)))("ProductInfo"), JArray)
                    For Each productInfo As JToken In products
                        Dim productId As Integer = CInt(Utils.GetJsonValueFromKey(CType(productInfo, JObject), "id", 0))
                        Dim productIdentify As String = CStr(Utils.GetJsonValueFromKey(CType(productInfo, JObject), "identification", String.Empty))
                        Dim product As JToken = productInfo("product")
                        Dim productDetailInfo As New Dictionary(Of String, CommProductInfo)
                        ' An entry with no id gets 0, and a repeated id makes Add throw, which
                        ' ends the whole load in the Catch below.
                        m_product_id_identify_map.Add(productId, productIdentify)
                        m_product_id_items_map.Add(productId, product)
                        ' Only an exact JArray is expanded; any other product value leaves this id
                        ' with an empty language map.
                        If product IsNot Nothing AndAlso product.GetType() Is GetType(JArray) Then
                            For Each item As JToken In product
                                Dim productItemInfo As CommProductInfo = ParseProductInfoFromJson(item, False)
                                productItemInfo.Brand = CStr(Utils.GetJsonValueFromKey(CType(productInfo, JObject), "brand", String.Empty))
                                Dim itemIdentify As Object = Utils.GetJsonValueFromKey(CType(item, JObject), "identification", "")
                                Dim productCommInfo As CommProductInfo = GetCommProductInfo(CStr(itemIdentify))
                                ' Item values take priority; the common info only fills fields
                                ' that are null or empty.
                                If productCommInfo IsNot Nothing Then
                                    If String.IsNullOrEmpty(productItemInfo.CopyRight) Then
                                        productItemInfo.CopyRight = productCommInfo.CopyRight
                                    End If
                                    If String.IsNullOrEmpty(productItemInfo.HomeUrl) Then
                                        productItemInfo.HomeUrl = productCommInfo.HomeUrl
                                    End If
                                    If String.IsNullOrEmpty(productItemInfo.SupportUrl) Then
                                        productItemInfo.SupportUrl = productCommInfo.SupportUrl
                                    End If
                                End If
                                Dim langcodes As String() = Lang.GetLangCodes(CStr(itemIdentify))
                                ' When two items list the same language code, the earlier item
                                ' keeps it; for example, if items A and B both list en, en maps to
                                ' A.
                                For i = 0 To langcodes.Length - 1
                                    Dim langcode As String = langcodes(i)
                                    If Not productDetailInfo.ContainsKey(langcode) Then
                                        productDetailInfo.Add(langcode, productItemInfo)
                                    End If
                                Next
                            Next
                        End If
                        ' Keyed by the id's string form, so 7 becomes "7".
                        m_product_detail_info.Add(CStr(productId), productDetailInfo)
                    Next
                End If
            End SyncLock
        Catch ex As Exception
            Logger.e(ex)
        End Try
    End Sub
End Class
End Namespace
