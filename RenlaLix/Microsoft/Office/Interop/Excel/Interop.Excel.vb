' Declares Excel's real-time data COM interfaces with their GUIDs and dispatch IDs. Excel calls
' ServerStart with an IRTDUpdateEvent callback, ConnectData and DisconnectData per topic, and
' Heartbeat. The server calls UpdateNotify when values change, and Excel then calls RefreshData,
' which returns topic IDs with values and sets TopicCount.
Imports RenlaLix
Imports System
Imports System.Runtime.InteropServices


Namespace Global.Microsoft.Office.Interop.Excel

<ComImport(),
 Guid("A43788C1-D91B-11D3-8F39-00C04F3651B8")> _
Public Interface IRTDUpdateEvent

    <DispId(10)>
    Sub UpdateNotify()

End Interface


<ComImport(),
 Guid("EC0E6191-DB51-11D3-8F3E-00C04F3651B8")> _
Public Interface IRtdServer
    <DispId(10)>
    Function ServerStart(<[In], MarshalAs(UnmanagedType.Interface)> CallbackObject As IRTDUpdateEvent) As Integer

    <DispId(11)>
    Function ConnectData(<[In]> TopicID As Integer, <[In]> ByRef Strings As Array, <[In], Out> ByRef GetNewValues As Boolean) As <MarshalAs(UnmanagedType.Struct)> Object

    <DispId(12)>
    Function RefreshData(<[In], Out> ByRef TopicCount As Integer) As Array

    <DispId(13)>
    Sub DisconnectData(<[In]> TopicID As Integer)

    <DispId(14)>
    Function Heartbeat() As Integer

    <DispId(15)>
    Sub ServerTerminate()

End Interface

End Namespace
