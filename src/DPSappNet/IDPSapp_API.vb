Option Strict On
Option Explicit On
Imports Microsoft.VisualBasic

Namespace DPSappNet
''' <summary>
''' Every call returns the reply as raw text, and none of them parses it.
''' </summary>
Public Interface IDPSapp_API

    '/// <summary>
    '/// 連接的API URL
    '/// </summary>
    Function SetApiUrl(ByVal url As String) As Boolean
    
    '/// <summary>
    '/// 登入函數
    '/// </summary>
    '/// <param name="account">Valtetor ID 帳號</param>
    '/// <param name="password">Valtetor ID 密碼</param>
    '/// <param name="sn">裝置序號</param>
    '/// <param name="log">當下的經度坐標，可使用GPS測得，不要給null，用0取代</param>
    '/// <param name="lat">當下的緯度坐標，可使用GPS測得，不要給null，用0取代</param>
    '/// <returns>回傳JSON 請參考API文件</returns>
    Function login(ByVal account As String, ByVal password As String, ByVal sn As String, ByVal lat As String, ByVal log As String) As String

    '/// <summary>
    '/// 上傳紀錄函數
    '/// </summary>
    '/// <param name="mKey">Valtetor ID 帳號的Key</param>
    '/// <param name="sn">裝置序號</param>
    '/// <param name="zipPath">要上傳的紀錄檔案路徑</param>
    '/// <param name="csvCRC32">紀錄的CRC32檢查碼</param>
    '/// <param name="file_id">紀錄的uuid</param>
    '/// <returns>回傳JSON 請參考API文件</returns>
    Function uploadRec(ByVal mKey As String, ByVal sn As String, ByVal zipPath As String, ByVal csvCRC32 As UInteger, ByVal file_id As String) As String
    '/// <summary>
    '/// 傳送警告函數
    '/// </summary>
    '/// <param name="mKey">Valtetor ID 帳號的Key</param>
    '/// <param name="sn">裝置序號</param>
    '/// <param name="w_type">警告類型 短路:1 非預期斷電:2 電流過高:3 風扇異常:4 元件過熱:5 反應時間外部測試:6 反應時間內部測試:7</param>
    '/// <returns>回傳JSON 請參考API文件</returns>
    Function sendWarn(ByVal mKey As String, ByVal sn As String, ByVal w_type As String) As String
    '/// <summary>
    '/// 設定設備是否開啟地圖功能
    '/// </summary>
    '/// <param name="mKey">Valtetor ID 帳號的Key</param>
    '/// <param name="sn">裝置序號</param>
    '/// <param name="on_map">開關這個設備的地圖功能，開則為1，關則為0</param>
    '/// <returns>回傳JSON 請參考API文件</returns>
    Function EnableLocation(ByVal mKey As String, ByVal sn As String, ByVal on_map As String) As String
    '/// <summary>
    '/// 詢問設備是否開啟地圖功能
    '/// </summary>
    '/// <param name="mKey">Valtetor ID 帳號的Key</param>
    '/// <param name="sn">裝置序號</param>
    '/// <returns>回傳JSON 請參考API文件</returns>
    Function GetLocation(ByVal mKey As String, ByVal sn As String) As String

    ''' <summary>
    ''' Returns the CRC-32 of the whole array. An empty array gives 0, and Nothing throws.
    ''' </summary>
    Function GetCRC32(ByVal byRec As Byte()) As UInteger

    ''' <summary>
    ''' Unlike the other calls, the serial number comes before mkey here.
    ''' </summary>
    Function GetCommand(ByVal sn As String, ByVal mkey As String, ByVal clientTime As String) As String
    ''' <summary>
    ''' cId and sId are sent as c_id and s_id, with the key named mkey.
    ''' </summary>
    Function executeCommand(ByVal mkey As String, ByVal sn As String, ByVal cId As String, ByVal sId As String) As String
    ''' <summary>
    ''' Takes no key or serial number. The reply comes from the IP lookup service, not from the API
    ''' URL.
    ''' </summary>
    Function GetIPaddress() As String
    ''' <summary>
    ''' Sent to powerStatusConfirm with the key under the name mkey.
    ''' </summary>
    Function sendWarnConfirm(ByVal mKey As String, ByVal sn As String) As String

End Interface
End Namespace
