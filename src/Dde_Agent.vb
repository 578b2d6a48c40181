' Wraps the Windows DDEML client API so the program can hold one DDE conversation with a server,
' read item values on request and receive advise notifications. DDE_Init registers the instance
' with DDECallback, DDE_Connect builds service and topic string handles and opens the
' conversation, and myRequest, DDE_StartAdvise and DDE_StopAdvise run client transactions on that
' conversation; DDE_Uninit tears it down again. Incoming XTYP_ADVDATA transactions reach
' DDECallback, which passes the item's string handle to AddDataAdvise so the Advise event can be
' raised with the item name. The shared LockObj serializes transactions across all instances, and
' IsPaused records whether callbacks are disabled through DdeEnableCallback, which also gates
' dde_Request.
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Timers
Imports System.Text.Encoding


Friend Class Dde_Agent


#Region " DDE Constants "
    Public Const MAGIC_NUMBER As Byte = &H3 ' used in APPCOMMANDS
    ' DMLErr status codes
    Public Const DMLERR_NO_ERROR As Byte = &H0
    ''' <summary>
    ''' The DDEML error codes form one consecutive block starting at &amp;H4000, so ReturnLastError
    ''' can match any value DdeGetLastError reports against this list; DMLERR_NO_ERROR alone is
    ''' zero.
    ''' </summary>
    Public Const DMLERR_ADVACKTIMEOUT As Int32 = &H4000
    Public Const DMLERR_BUSY As Int32 = &H4001
    Public Const DMLERR_DATAACKTIMEOUT As Int32 = &H4002
    Public Const DMLERR_DLL_NOT_INITIALIZED As Int32 = &H4003
    Public Const DMLERR_DLL_USAGE As Int32 = &H4004
    Public Const DMLERR_EXECACKTIMEOUT As Int32 = &H4005
    Public Const DMLERR_INVALIDPARAMETER As Int32 = &H4006
    Public Const DMLERR_LOW_MEMORY As Int32 = &H4007
    Public Const DMLERR_MEMORY_ERROR As Int32 = &H4008
    Public Const DMLERR_NOTPROCESSED As Int32 = &H4009
    Public Const DMLERR_NO_CONV_ESTABLISHED As Int32 = &H400A
    Public Const DMLERR_POKEACKTIMEOUT As Int32 = &H400B
    Public Const DMLERR_POSTMSG_FAILED As Int32 = &H400C
    Public Const DMLERR_REENTRANCY As Int32 = &H400D
    Public Const DMLERR_SERVER_DIED As Int32 = &H400E
    Public Const DMLERR_SYS_ERROR As Int32 = &H400F
    Public Const DMLERR_UNADVACKTIMEOUT As Int32 = &H4010
    Public Const DMLERR_UNFOUND_QUEUE_ID As Int32 = &H4011

    ' DDEML Registration Constants
    Public Const DNS_REGISTER As Long = &H1
    Public Const DNS_UNREGISTER As Long = &H2

    ' DDEML Transaction class flags
    Public Const XCLASS_BOOL As Long = &H1000
    Public Const XCLASS_DATA As Long = &H2000
    Public Const XCLASS_FLAGS As Long = &H4000
    Public Const XCLASS_NOTIFICATION As Long = &H8000

    ' DDEML Transaction constants
    Public Const XTYPF_NOBLOCK As Long = &H2
    ''' <summary>
    ''' Or-ing in the class flag leaves the value unchanged here: &amp;H4010 Or &amp;H4000 is still
    ''' &amp;H4010, because that bit is already set; the flag matters for types such as
    ''' XTYP_REQUEST, where &amp;H20B0 Or &amp;H2000 is &amp;H20B0 as well.
    ''' </summary>
    Public Const XTYP_ADVDATA As Long = (&H4010 Or XCLASS_FLAGS)
    Public Const XTYP_ADVREQ As Long = (&H2022 Or XCLASS_DATA Or XTYPF_NOBLOCK)
    Public Const XTYP_ADVSTART As Long = (&H1030 Or XCLASS_BOOL)
    Public Const XTYP_ADVSTOP As Long = (&H8040 Or XCLASS_NOTIFICATION)
    Public Const XTYP_CONNECT As Long = (&H1062 Or XCLASS_BOOL Or XTYPF_NOBLOCK)
    Public Const XTYP_CONNECT_CONFIRM As Long = (&H8072 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)
    Public Const XTYP_DISCONNECT As Long = (&H80C2 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)
    Public Const XTYP_ERROR As Long = (&H8002 Or XCLASS_NOTIFICATION)
    Public Const XTYP_EXECUTE As Long = (&H4050 Or XCLASS_FLAGS)
    ''' <summary>
    ''' XTYP_MASK and XTYP_SHIFT are not transaction types; masking and shifting turns a type into a
    ''' small index, e.g. (&amp;H20B0 And &amp;HF0) &gt;&gt; 4 gives 11 for XTYP_REQUEST.
    ''' </summary>
    Public Const XTYP_MASK As Long = &HF0 ' transaction type mask
    Public Const XTYP_MONITOR As Long = (&H80F2 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)
    Public Const XTYP_POKE As Long = (&H4090 Or XCLASS_FLAGS)
    Public Const XTYP_REGISTER As Long = (&H80A2 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)
    Public Const XTYP_REQUEST As Long = (&H20B0 Or XCLASS_DATA)
    Public Const XTYP_SHIFT As Byte = &H4 'shift to turn XTYP into an index
    Public Const XTYP_UNREGISTER As Long = (&H80D2 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)
    Public Const XTYP_WILDCONNECT As Long = (&H20E2 Or XCLASS_DATA Or XTYPF_NOBLOCK)
    Public Const XTYP_XACT_COMPLETE As Long = (&H8080 Or XCLASS_NOTIFICATION)

    Public Const CP_WINANSI As Long = 1004&
    Public Const CP_WINUNICODE As Long = 1200&

    ' Standard Clipboard formats
    Public Const CF_TEXT As Long = 1

    ' DdeClientTransaction
    Public Const CBF_SKIP_ALLNOTIFICATIONS As Long = &H3C0000

    ' DdeInitlize - initialization flags
    Public Const APPCLASS_MONITOR As Long = &H1 ' Monitor application.
    Public Const APPCMD_CLIENTONLY As Long = &H10 ' Client-only application.

    ' DdeInitialize - filter flags
    Public Const MF_CALLBACKS As Long = &H8000000
    Public Const MF_CONV As Long = &H40000000
    Public Const MF_ERRORS As Long = &H10000000
    Public Const MF_HSZ_INFO As Long = &H1000000
    Public Const MF_LINKS As Long = &H20000000
    Public Const MF_POSTMSGS As Long = &H4000000
    Public Const MF_SENDMSGS As Long = &H2000000

    ''' <summary>
    ''' Passing TIMEOUT_ASYNC as the dwTimeout of DdeClientTransaction asks DDEML for an
    ''' asynchronous transaction; every call in this class passes a finite millisecond timeout
    ''' instead, so each one blocks until the server answers or the time runs out.
    ''' </summary>
    Public Const TIMEOUT_ASYNC As Long = &HFFFF&
    Public Const QID_SYNC As Long = &HFFFF&
    Public Const DDE_FACK As Long = &H8000&
    Public Const DDE_FBUSY As Long = &H4000&
    Public Const DDE_FNOTPROCESSED As Long = &H0&

    Public Const EC_ENABLEALL As Long = 0&
    Public Const EC_DISABLE As Long = &H8&

#End Region

    ''' <summary>
    ''' Declared so the kernel thread id can be read; the DDEML calls themselves go through the
    ''' Declare block that follows.
    ''' </summary>
    Declare Function GetCurrentThreadId Lib "kernel32.dll" Alias _
         "GetCurrentThreadId" () As Integer

#Region " DDEML Imports "
    Public Declare Function DdeAbandonTransaction Lib "user32.dll" (ByVal idInst As Integer, ByVal hConv As IntPtr, ByVal idTransaction As Integer) As Boolean
    ''' <summary>
    ''' DdeAccessData and DdeGetData are two ways to read a data handle's bytes; myRequest uses
    ''' DdeGetData, first with a null buffer to learn the size, then with a buffer of that size.
    ''' </summary>
    Public Declare Function DdeAccessData Lib "user32.dll" (ByVal hData As IntPtr, ByRef pcbDataSize As Integer) As IntPtr
    Public Declare Function DdeAddData Lib "user32.dll" (ByVal hData As IntPtr, ByVal pSrc() As Byte, ByVal cb As Integer, ByVal cbOff As Integer) As IntPtr
    ''' <summary>
    ''' Two overloads exist so a transaction can send either a raw pointer or a managed byte array;
    ''' every call here passes IntPtr.Zero with length 0, because requests and advise start/stop
    ''' carry no outgoing data.
    ''' </summary>
    Public Declare Function DdeClientTransaction Lib "user32.dll" (ByVal pData As IntPtr, ByVal cbData As Integer, ByVal hConv As IntPtr, ByVal hszItem As IntPtr, ByVal wFmt As Integer, ByVal wType As Integer, ByVal dwTimeout As Integer, ByRef pdwResult As Integer) As IntPtr ' use System.IntPtr
    Public Declare Function DdeClientTransaction Lib "user32.dll" (ByVal pData() As Byte, ByVal cbData As Integer, ByVal hConv As IntPtr, ByVal hszItem As IntPtr, ByVal wFmt As Integer, ByVal wType As Integer, ByVal dwTimeout As Integer, ByRef pdwResult As Integer) As IntPtr ' use System.IntPtr
    Public Declare Function DdeCmpStringHandles Lib "user32.dll" (ByVal hsz1 As IntPtr, ByVal hsz2 As IntPtr) As Integer
    Public Declare Function DdeConnect Lib "user32.dll" (ByVal idInst As Integer, ByVal hszService As IntPtr, ByVal hszTopic As IntPtr, ByVal pCC As IntPtr) As IntPtr 'use System.IntPtr
    Public Declare Function DdeConnectList Lib "user32.dll" (ByVal idInst As Integer, ByVal hszService As IntPtr, ByVal hszTopic As IntPtr, ByVal hConvList As IntPtr, ByVal pCC As IntPtr) As IntPtr ' use System.IntPtr
    Public Declare Function DdeCreateDataHandle Lib "user32.dll" (ByVal idInst As Integer, ByVal pSrc() As Byte, ByVal cb As Integer, ByVal cbOff As Integer, ByVal hszItem As IntPtr, ByVal wFmt As Integer, ByVal afCmd As Integer) As IntPtr ' use System.IntPtr
    Public Declare Function DdeCreateStringHandle Lib "user32.dll" (ByVal idInst As Integer, ByVal psz As String, ByVal iCodePage As Integer) As IntPtr ' use System.IntPtr

    Public Declare Function DdeDisconnect Lib "user32.dll" (ByVal hConv As IntPtr) As Boolean
    Public Declare Function DdeDisconnectList Lib "user32.dll" (ByVal hConvList As IntPtr) As Boolean
    Public Declare Function DdeEnableCallback Lib "user32.dll" (ByVal idInst As Integer, ByVal hConv As IntPtr, ByVal wCmd As Integer) As Boolean
    Public Declare Function DdeFreeDataHandle Lib "user32.dll" (ByVal hData As IntPtr) As Boolean ' use System.IntPtr
    Public Declare Function DdeFreeStringHandle Lib "user32.dll" (ByVal idInst As Integer, ByVal hsz As IntPtr) As Boolean ' use System.IntPtr

    Public Declare Function DdeGetData Lib "user32.dll" (ByVal hData As IntPtr, <Out()> ByVal pDst() As Byte, ByVal cbMax As Integer, ByVal cbOff As Integer) As Integer ' use System.IntPtr
    Public Declare Function DdeGetLastError Lib "user32.dll" (ByVal idInst As Integer) As Integer
    Public Declare Function DdeImpersonateClient Lib "user32.dll" (ByVal hConv As IntPtr) As Boolean ' use System.IntPtr
    ''' <summary>
    ''' The ByRef instance id is filled in by DDEML on success and must be passed to every later
    ''' DDEML call; the callback delegate passed here must stay referenced for as long as the
    ''' instance exists.
    ''' </summary>
    Public Declare Function DdeInitialize Lib "user32.dll" (ByRef pidInst As Integer, ByVal pfnCallback As DdeCallbackDelegate, ByVal afCmd As Integer, ByVal ulRes As Integer) As Integer
    Public Declare Function DdeKeepStringHandle Lib "user32.dll" (ByVal idInst As Integer, ByVal hsz As IntPtr) As Boolean ' use System.IntPtr

    Public Declare Function DdeNameService Lib "user32.dll" (ByVal idInst As Integer, ByVal hsz1 As IntPtr, ByVal hsz2 As IntPtr, ByVal afCmd As Integer) As IntPtr ' use System.IntPtr
    Public Declare Function DdePostAdvise Lib "user32.dll" (ByVal idInst As Integer, ByVal hszTopic As IntPtr, ByVal hszItem As IntPtr) As Boolean
    Public Declare Function DdeQueryConvInfo Lib "user32.dll" (ByVal hConv As IntPtr, ByVal idTransaction As Integer, ByVal pConvInfo As IntPtr) As Integer ' use a pointer to a ConvInfo structure
    Public Declare Function DdeQueryNextServer Lib "user32.dll" (ByVal hConvList As IntPtr, ByVal hConvPrev As IntPtr) As IntPtr '  use System.IntPtr
    Public Declare Function DdeQueryString Lib "user32.dll" (ByVal idInst As Integer, ByVal hsz As IntPtr, ByVal psz As System.Text.StringBuilder, ByVal cchMax As Integer, ByVal iCodePage As Integer) As Integer ' use System.IntPtr
    Public Declare Function DdeReconnect Lib "user32.dll" (ByVal hConv As IntPtr) As IntPtr ' use System.IntPtr

    Public Declare Function DdeSetUserHandle Lib "user32.dll" (ByVal hConv As IntPtr, ByVal id As Integer, ByVal hUser As IntPtr) As Boolean
    Public Declare Function DdeUnaccessData Lib "user32.dll" (ByVal hData As IntPtr) As Boolean ' use System.IntPtr
    Public Declare Function DdeUninitialize Lib "user32.dll" (ByVal idInst As Integer) As Boolean
#End Region

#Region " DDEML structures "
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> Public Structure SECURITY_QUALITY_OF_SERVICE
        Public Length As Long
        Public Impersonationlevel As Long
        Public ContextTrackingMode As Long
        Public EffectiveOnly As Long
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> Public Structure CONVCONTEXT
        Public cb As Long
        Public wFlags As Long
        Public wCountryID As Long
        Public iCodePage As Long
        Public dwLangID As Long
        Public dwSecurity As Long
        Public qos As SECURITY_QUALITY_OF_SERVICE
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> Public Structure CONVINFO
        Public cb As Long
        Public hUser As Long
        Public hConvPartner As Long
        Public hszSvcPartner As Long
        Public hszServiceReq As Long
        Public hszTopic As Long
        Public hszItem As Long
        Public wFmt As Long
        Public wType As Long
        Public wStatus As Long
        Public wConvst As Long
        Public wLastError As Long
        Public hConvList As Long
        Public ConvCtxt As CONVCONTEXT
        Public hwnd As Long
        Public hwndPartner As Long
    End Structure

#End Region

    ''' <summary>
    ''' Signature DDEML calls back on for each transaction; it matches the Win32 callback with
    ''' handles as IntPtr, so the same code works for 32- and 64-bit processes.
    ''' </summary>
    Public Delegate Function DdeCallbackDelegate(ByVal uType As Int32, ByVal uFmt As Int32, ByVal hConv As IntPtr, ByVal hsz1 As IntPtr, ByVal hsz2 As IntPtr, ByVal hData As IntPtr, ByVal dwData1 As IntPtr, ByVal dwData2 As IntPtr) As IntPtr
    Public Delegate Function myRequestDelegate(ByVal item As String, ByVal format As Integer) As String

    ''' <summary>
    ''' Shared across all instances: AddDataAdvise sets it to "MyRequest" while an advise is being
    ''' handled and clears it afterwards, so an exception inside that window leaves it set.
    ''' </summary>
    Friend Shared DdeStatus As String = ""
    ''' <summary>
    ''' Holding the delegate in a field keeps it from being garbage-collected while DDEML still
    ''' holds the function pointer created from it.
    ''' </summary>
    Public DCB As DdeCallbackDelegate = AddressOf DDECallback
    ''' <summary>
    ''' Counts consecutive failed requests in myRequest; any successful read resets it to zero.
    ''' </summary>
    Private ErrCount As Integer = 0
    Friend MyDiscon As Dde_Plug.Dde_Control

    ''' <summary>
    ''' Millisecond timeout for the synchronous XTYP_REQUEST in myRequest, exposed through the
    ''' TimeOut property.
    ''' </summary>
    Private GTimeOut As Integer = 1000
    ''' <summary>
    ''' Millisecond timeout for advise start and stop transactions; DDE_StopAdvise with StopAnyWay
    ''' sets it to 0, and that value stays for every later advise call.
    ''' </summary>
    Private GRelaseTimeOut As Integer = 20
    Private Service As String
    Private Topic As String
    Private LastMsg As String
    ''' <summary>
    ''' Zero means DDEML is not initialized; DDE_Connect and DDE_Uninit test it against Nothing,
    ''' which for Integer is also zero.
    ''' </summary>
    Private g_lInstID As Integer
    ''' <summary>
    ''' Conversation handle; IntPtr.Zero means no conversation, and comparing with Nothing tests the
    ''' same value.
    ''' </summary>
    Private g_hDDEConv As IntPtr
    Private g_hService As IntPtr
    Private g_hTopic As IntPtr

    Friend IsConnected As Boolean = False
    Friend IsPaused As Boolean = False

    ''' <summary>
    ''' Raised with the name of the item whose value changed; the event carries only the name, so a
    ''' handler fetches the value itself.
    ''' </summary>
    Friend Event Advise(ByVal Item As String)

    ''' <summary>
    ''' Items for which XTYP_ADVSTART succeeded; DDE_StartAdvise refuses items already here and
    ''' DDE_StopAdvise ignores items that are missing.
    ''' </summary>
    Private Hot_Advise_Items As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Drained by Advise_Items_Timer_Elapsed, which raises Advise for each key and then clears the
    ''' dictionary.
    ''' </summary>
    Private Advise_Items As New Dictionary(Of String, Boolean)

#Region "Error Handle"
    ''' <summary>
    ''' Turns the instance's last DDEML error into a text line, stores it in LastMsg and returns it;
    ''' on an exception it logs and returns an empty string.
    ''' </summary>
    Public Function ReturnLastError() As String
        Try
            ' DdeGetLastError also resets the instance's error code to DMLERR_NO_ERROR, so a
            ' second call right after the first reports no error.
            Dim TrError As Long = DdeGetLastError(g_lInstID)
            ' This text stays only for codes outside the list below; e.g. &H4020 is returned as
            ' "TranslateError() return=16416".
            LastMsg = "TranslateError() return=" & TrError & vbNewLine
            Select Case TrError
                Case DMLERR_NO_ERROR
                    LastMsg = "TranslateError() DMLERR_NO_ERROR" & vbNewLine
                Case DMLERR_ADVACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_ADVACKTIMEOUT" & vbNewLine
                Case DMLERR_BUSY
                    LastMsg = "TranslateError() DMLERR_BUSY" & vbNewLine
                Case DMLERR_DATAACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_DATAACKTIMEOUT" & vbNewLine
                Case DMLERR_DLL_NOT_INITIALIZED
                    LastMsg = "TranslateError() DMLERR_NOT_INITIALIZED" & vbNewLine
                Case DMLERR_DLL_USAGE
                    LastMsg = "TranslateError() DMLERR_USAGE" & vbNewLine
                Case DMLERR_EXECACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_EXECACKTIMEOUT" & vbNewLine
                Case DMLERR_INVALIDPARAMETER
                    LastMsg = "TranslateError() DMLERR_INVALIDPARAMETER" & vbNewLine
                Case DMLERR_LOW_MEMORY
                    LastMsg = "TranslateError() DMLERR_LOW_MEMORY" & vbNewLine
                Case DMLERR_MEMORY_ERROR
                    LastMsg = "TranslateError() DMLERR_MEMORY_ERROR" & vbNewLine
                Case DMLERR_NOTPROCESSED
                    LastMsg = "TranslateError() DMLERR_NOTPROCESSED" & vbNewLine
                Case DMLERR_NO_CONV_ESTABLISHED
                    LastMsg = "TranslateError() DMLERR_NO_CONV_ESTABLISHED" & vbNewLine
                Case DMLERR_POKEACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_POKEACKTIMEOUT" & vbNewLine
                Case DMLERR_POSTMSG_FAILED
                    LastMsg = "TranslateError() DMLERR_POSTMSG_FAILED" & vbNewLine
                Case DMLERR_REENTRANCY
                    LastMsg = "TranslateError() DMLERR_REENTRANCY" & vbNewLine
                Case DMLERR_SERVER_DIED
                    LastMsg = "TranslateError() DMLERR_SERVER_DIED" & vbNewLine
                Case DMLERR_SYS_ERROR
                    LastMsg = "TranslateError() DMLERR_SYS_ERROR" & vbNewLine
                Case DMLERR_UNADVACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_UNADVACKTIMEOUT" & vbNewLine
                Case DMLERR_UNFOUND_QUEUE_ID
                    LastMsg = "TranslateError() DMLERR_UNFOUND_QUEUE_ID" & vbNewLine
            End Select
            Return LastMsg
        Catch ex As Exception
            GeneralTools.Write2Log("iDDE ReturnLastError Err : " & ex.Message, True, True)
            Return ""
        End Try
    End Function
#End Region

    ''' <summary>
    ''' The argument is typed Object but cast to Dde_Control, so anything else passed here throws
    ''' InvalidCastException from the constructor; with no argument MyDiscon stays Nothing, which
    ''' AddDataAdvise then uses when CallStopDde is set.
    ''' </summary>
    Sub New(Optional ByVal myDis As Object = Nothing)

        If Not (myDis Is Nothing) Then
            MyDiscon = CType(myDis, Dde_Control)
        End If

    End Sub

    ''' <summary>
    ''' Only myRequest reads this value; the advise transactions use GRelaseTimeOut instead.
    ''' </summary>
    Public Property TimeOut() As Integer
        Get
            TimeOut = GTimeOut
        End Get
        Set(ByVal Value As Integer)
            GTimeOut = Value
        End Set
    End Property

#Region "DDE Functions"

    ''' <summary> Releases an application instance from the DDE conversations it is part of. </summary>
    Public Function Abandon() As Boolean
        ' Transaction id 0 abandons every asynchronous transaction on the current conversation;
        ' DDE_Uninit calls this first, even when no conversation exists.
        Return DdeAbandonTransaction(g_lInstID, g_hDDEConv, 0)
    End Function

    ''' <summary> Registers an application with the DDE Management Library (DDEML) </summary>
    Public Function DDE_Init() As Boolean
        ' Initializes only when no instance id is held yet, so calling it again after a success
        ' returns True without touching DDEML.
        Try
            Call GeneralTools.Write2Log("Init", True, True)
            If (g_lInstID = 0) Then
                ' Re-assigned because DDE_Uninit sets DCB to Nothing; the fresh delegate must be
                ' the one passed to DdeInitialize and kept alive afterwards.
                DCB = AddressOf DDECallback
                ' Flags: MF_POSTMSGS Or MF_SENDMSGS Or APPCMD_CLIENTONLY = &H4000000 Or &H2000000
                ' Or &H10 = &H6000010, registering as a client-only application.
                If (DdeInitialize(g_lInstID, DCB, MF_POSTMSGS Or MF_SENDMSGS Or APPCMD_CLIENTONLY, 0) <> DMLERR_NO_ERROR) Then
                    LastMsg = "DDE_Init() initialize failure." & vbNewLine
                    GeneralTools.Write2Log("DDE_Init ERR : " & ReturnLastError(), True, True)
                    Return False
                End If
                LastMsg = "DDE_Init() initialize success." & vbNewLine
                Return True
            End If
            Call GeneralTools.Write2Log("End Init", True, True)
            Return True
        Catch ex As Exception
            GeneralTools.Write2Log("iDDE DDE_Init Err : " & ex.Message, True, True)
            Return False
        End Try
    End Function

    ''' <summary> Frees all DDEML resources associated with the calling instance. </summary>
    Public Function DDE_Uninit() As Long
        ' Order matters: pending transactions are abandoned and the conversation closed before the
        ' instance is released, since the conversation handle belongs to that instance.
        Try
            Call GeneralTools.Write2Log("Uninit", True, True)
            Abandon()
            If g_hDDEConv <> Nothing Then DDE_Disconnect()
            Dim UninitSuccess As Boolean = True
            ' If DdeUninitialize fails, the instance id is kept so a later call can try again.
            If g_lInstID <> Nothing Then
                UninitSuccess = DdeUninitialize(g_lInstID)
                If UninitSuccess Then
                    ' The delegate reference is dropped only once DdeUninitialize has succeeded, so
                    ' DDEML no longer needs the callback; DDE_Init sets it again.
                    DCB = Nothing
                    LastMsg = "DDE_Uninit() uninitialize success." & vbNewLine
                    g_lInstID = Nothing
                    DDE_ConnectionFreeStringHandles()
                Else
                    LastMsg = "DDE_Uninit() uninitialize failure." & vbNewLine
                    GeneralTools.Write2Log("DDE_Uninit ERR : " & ReturnLastError(), True, True)
                End If
            End If
            Call GeneralTools.Write2Log("End Uninit", True, True)
            ' CLng(True) is -1 in Visual Basic, so success returns -1, failure 0, and an exception
            ' 0 as well.
            Return CLng(UninitSuccess)
        Catch ex As Exception
            GeneralTools.Write2Log("iDDE DDE_Uninit Err : " & ex.Message, True, True)
            Return 0
        End Try
    End Function
#End Region


#Region "DDE Main Functions"
    ''' <summary> Establishes a conversation with a server application given the service name and topic name. </summary>
    ''' <param name="Service"> The name of the service to connect to. </param>
    ''' <param name="Topic"> The Name of the Topic to connect to. </param>
    Public Function DDE_Connect(ByVal Service As String, ByVal Topic As String) As Boolean
        ' Every failure path, including the exceptions thrown below, is caught in this method and
        ' ends as a logged False.
        Try
            Call GeneralTools.Write2Log("Connected", True, True)
            ' Lazily initializes DDEML; the return value is not checked, so a failed init shows up
            ' as a failed DdeConnect below.
            If g_lInstID = Nothing Then DDE_Init()
            ' Only one conversation is kept; connecting twice without DDE_Disconnect returns False
            ' instead of replacing the handle.
            If g_hDDEConv <> Nothing Then Throw New InvalidCastException("The DDE Is Already Connect")
            If (Service <> "" AndAlso Topic <> "") Then
                ' Old handles are freed before new ones are made, so reconnecting to another
                ' service or topic does not keep the previous handles.
                DDE_ConnectionFreeStringHandles()
                DDE_ConnectionCreateStringHandles(Service, Topic)
            Else
                Throw New InvalidCastException("Servise Or Topic isNot set")
            End If
            ' A null CONVCONTEXT pointer lets DDEML use its default conversation context.
            g_hDDEConv = DdeConnect(g_lInstID, g_hService, g_hTopic, IntPtr.Zero)
            If g_hDDEConv <> IntPtr.Zero Then
                IsConnected = True
                LastMsg = "DDE_Connect() connection success." & vbNewLine
            Else
                IsConnected = False
                LastMsg = "DDE_Connect() connection failure." & vbNewLine
            End If
            Call GeneralTools.Write2Log("End Connected", True, True)
            Return IsConnected
        Catch ex As Exception
            GeneralTools.Write2Log("iDDE DDE_Connect Err : " & ex.Message, True, True)
            Return False
        End Try
    End Function

    ''' <summary> Terminates a conversation a client application is having with a server application. </summary>
    Public Function DDE_Disconnect() As Boolean
        ' With no open conversation this does nothing and returns True; the handle and IsConnected
        ' are cleared only when DdeDisconnect succeeds.
        Try
            Call GeneralTools.Write2Log("DisConnected", True, True)
            Dim DisConnected As Boolean = True
            If g_hDDEConv <> IntPtr.Zero Then
                DisConnected = DdeDisconnect(g_hDDEConv)
                If DisConnected Then
                    LastMsg = "DDE_Disconnect() disconnect success." & vbNewLine
                    g_hDDEConv = IntPtr.Zero
                    IsConnected = False
                Else
                    LastMsg = "DDE_Disconnect() disconnect failure." & vbNewLine
                    GeneralTools.Write2Log("DDE_Disconnect ERR : " & ReturnLastError(), True, True)
                End If
            End If
            Call GeneralTools.Write2Log("End DisConnected", True, True)
            Return (DisConnected)
        Catch ex As Exception
            GeneralTools.Write2Log("iDDE DDE_Disconnect Err : " & ex.Message, True, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when not connected or while callbacks are paused; because DDE_StartAdvise leaves
    ''' the conversation paused and AddDataAdvise pauses during the Advise event, a handler that
    ''' needs the value during that event has to call myRequest directly.
    ''' </summary>
    Public Function dde_Request(ByVal item As String) As String
        Try
            If IsConnected = False OrElse IsPaused = True Then Return ""
            Return myRequest(item)
        Catch ex As Exception
            GeneralTools.Write2Log("iDDE myRequest1 Err : " & ex.Message, True, True)
            Return ""
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Runs a synchronous XTYP_REQUEST for one item in CF_TEXT and decodes the returned bytes;
    ''' after more than 10 consecutive failures it returns "Conn_Bug!" instead of "", e.g. the 11th
    ''' failure in a row takes ErrCount from 10 to 11.
    ''' </summary>
    Public Function myRequest(ByVal item As String) As String   'item = ex. "FLD1"
        Dim result As Integer = 0
        ' One-byte placeholder; it is resized once the real data length is known.
        Dim Buffer() As Byte = New Byte(0) {}
        Dim ReturnedDataHandle As IntPtr = Nothing
        Dim Str As String
        Dim ItemHandle As IntPtr
        Dim DataLen As Integer
        Try
            ' The shared lock keeps this request from overlapping advise start/stop transactions
            ' run by any instance.
            SyncLock LockObj
                ' The item string handle exists only for this transaction and is freed right
                ' after, whether or not data came back.
                ItemHandle = DdeCreateStringHandle(g_lInstID, item, CP_WINANSI)
                ReturnedDataHandle = DdeClientTransaction(IntPtr.Zero, 0, g_hDDEConv, ItemHandle, CF_TEXT, XTYP_REQUEST, GTimeOut, result)
                DdeFreeStringHandle(g_lInstID, ItemHandle)
            End SyncLock
        Catch ex As Exception
            Call GeneralTools.Write2Log("myRequest 1.0 Err : " & ex.Message, True, True)
            ErrCount += 1
            If ErrCount > 10 Then
                Return "Conn_Bug!"
            Else
                Return ""
            End If
        End Try
        Try
            ' A zero data handle means the request failed or timed out; the reason is read from
            ' DdeGetLastError for the log.
            If ReturnedDataHandle <> Nothing Then
                ' Passing a null buffer with length 0 makes DdeGetData return the data's size,
                ' which sizes the buffer for the second call.
                DataLen = DdeGetData(ReturnedDataHandle, Nothing, 0, 0)
                ReDim Buffer(DataLen - 1)
                DataLen = DdeGetData(ReturnedDataHandle, Buffer, Buffer.Length, 0)
                DdeFreeDataHandle(ReturnedDataHandle) ' we must free it or get Leeks in memory...
            Else
                Call GeneralTools.Write2Log("myRequest 1.1 Bug : " & ReturnLastError() & " | Item : " & item, True, True)
                ErrCount += 1
                If ErrCount > 10 Then
                    Return "Conn_Bug!"
                Else
                    Return ""
                End If
            End If
            ' Reached only after data was read, so one good request clears any earlier run of
            ' failures.
            ErrCount = 0
            ' The bytes are decoded with code page 1255; any terminator byte the server included
            ' stays in the returned string.
            Str = Encoding.GetEncoding(1255).GetString(Buffer)
        Catch ex As Exception
            ErrCount += 1
            Call GeneralTools.Write2Log("myRequest 1.2 Err : " & ex.Message, True, True)
            Return ""
        End Try
        Return Str
    End Function

    ''' <summary>
    ''' Creates both string handles in CP_WINANSI and records Service and Topic only when both
    ''' handles were created; on failure the names are blanked and the exception is passed on to
    ''' DDE_Connect.
    ''' </summary>
    Private Sub DDE_ConnectionCreateStringHandles(ByRef sTheService As String, ByRef sTheTopic As String)
        Try
            g_hService = DdeCreateStringHandle(g_lInstID, sTheService, CP_WINANSI)
            g_hTopic = DdeCreateStringHandle(g_lInstID, sTheTopic, CP_WINANSI)
            ' Either handle being zero counts as failure; a handle that was created is left in its
            ' field and freed by the next DDE_ConnectionFreeStringHandles call.
            If (g_hService = Nothing) Or (g_hTopic = Nothing) Then
                Service = "" : Topic = ""
                Throw New Exception("Service or Topic Can't Set properly")
            End If
            Service = sTheService : Topic = sTheTopic
        Catch ex As Exception
            GeneralTools.Write2Log("iDDE DDE_CreateStringHandles Err : " & ex.Message, True, True)
            Service = "" : Topic = ""
            Throw ex
        End Try
    End Sub


#Region "Notification Msgs"

    ''' <summary> Frees the service and topic string handles in the calling application. </summary>
    Private Sub DDE_ConnectionFreeStringHandles()
        ' Each handle is freed only if set, then both fields are zeroed so a second call frees
        ' nothing twice.
        Try
            If g_hService <> (IntPtr.Zero) Then DdeFreeStringHandle(g_lInstID, g_hService)
            If g_hTopic <> (IntPtr.Zero) Then DdeFreeStringHandle(g_lInstID, g_hTopic)
            g_hService = IntPtr.Zero : g_hTopic = IntPtr.Zero
        Catch ex As Exception
            GeneralTools.Write2Log("iDDE DDE_FreeStringHandles Err : " & ex.Message, True, True)
            Throw ex
        End Try
    End Sub

#End Region

#Region "DDE Advise"
    Public Function DDE_StartAdvise(ByVal Item As String) As Boolean
        Try
            ' Re-advising a tracked item is refused before any DDE call, and the exception is
            ' turned into a logged False below.
            If Hot_Advise_Items.ContainsKey(Item) Then Throw New Exception("This Items Is Already Advise")
            Dim Holder_Item As IntPtr = DdeCreateStringHandle(g_lInstID, Item, CP_WINANSI)
            If Holder_Item = Nothing Then Throw New Exception("DDE_StartAdvise Holder_Item Failed")
            Dim AdviseResult As IntPtr
            ' With no conversation no transaction is sent, AdviseResult stays zero and the method
            ' returns False after freeing the handle.
            If g_hDDEConv <> (IntPtr.Zero) Then
                SyncLock LockObj 'Avoid "&H00000080 (XTYP_REQUEST) transaction not registered Error
                    ' Callbacks are enabled only for the length of the transaction; the Pause
                    ' afterwards leaves the conversation paused on return, so IsPaused is True
                    ' after this call even if it was False before.
                    DDE_Resume()
                    ' For a synchronous XTYP_ADVSTART a nonzero return means the server accepted
                    ' the advise loop; the wait is limited to GRelaseTimeOut milliseconds.
                    AdviseResult = DdeClientTransaction(IntPtr.Zero, 0, g_hDDEConv, Holder_Item, CF_TEXT, XTYP_ADVSTART, GRelaseTimeOut, 0)
                    DDE_Pause()
                End SyncLock
                If AdviseResult <> (IntPtr.Zero) Then
                    LastMsg = "DDE_StartAdvise() advise start success." & vbNewLine
                    ' Only successful starts are tracked, so a failed start can be retried with
                    ' the same item.
                    Hot_Advise_Items.Add(Item, True)
                Else
                    GeneralTools.Write2Log("DDE_StartAdvise Bug : " & ReturnLastError, True, True) ' "Exceeded DDE time limit for Response
                    LastMsg = "DDE_StartAdvise() advise start failure." & vbNewLine
                End If
            End If
            If Holder_Item <> Nothing Then DdeFreeStringHandle(g_lInstID, Holder_Item)
            Return AdviseResult <> IntPtr.Zero
        Catch ex As Exception
            GeneralTools.Write2Log("iDDE DDE_StartAdvise ERR : " & ex.Message & " | Item : " & Item, True, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An item not in Hot_Advise_Items returns False with no DDE call; StopAnyWay resumes callbacks
    ''' first and turns a failed stop from a thrown error into a plain False.
    ''' </summary>
    Public Function DDE_StopAdvise(ByVal Item As String, Optional ByVal StopAnyWay As Boolean = False) As Boolean
        Try
            If Not (Hot_Advise_Items.ContainsKey(Item)) Then Return False
            Dim Holder_Item As IntPtr = DdeCreateStringHandle(g_lInstID, Item, CP_WINANSI)
            If Holder_Item = Nothing Then Throw New Exception("DDE_StopAdvise Holder_Item Failed")
            Dim AdviseResult As IntPtr
            If g_hDDEConv <> (IntPtr.Zero) Then
                SyncLock LockObj 'Avoid "&H00000080 (XTYP_REQUEST) transaction not registered Error
                    ' On a single-line If both statements after Then depend on StopAnyWay, so only
                    ' that path resumes callbacks and sets the advise timeout to 0.
                    If (StopAnyWay) Then DDE_Resume() : GRelaseTimeOut = 0
                    AdviseResult = DdeClientTransaction(IntPtr.Zero, 0, g_hDDEConv, Holder_Item, CF_TEXT, XTYP_ADVSTOP, GRelaseTimeOut, 0)
                End SyncLock
                If AdviseResult <> (IntPtr.Zero) Then
                    ' On success the item is untracked and may be advised again; on a failure with
                    ' StopAnyWay it stays tracked.
                    Hot_Advise_Items.Remove(Item)
                    LastMsg = "DDE_StopAdvise() advise stop success." & vbNewLine
                Else
                    If (Not StopAnyWay) Then
                        GeneralTools.Write2Log("DDE_StopAdvise Bug : " & ReturnLastError, True, True)
                        LastMsg = "DDE_StopAdvise() advise stop failure." & vbNewLine
                        ' The handle is freed here because the throw skips the free at the end of
                        ' the method.
                        DdeFreeStringHandle(g_lInstID, Holder_Item)
                        Throw New Exception(ReturnLastError())        '"Exceeded DDE time limit for Response
                    End If
                End If
            End If
            If Holder_Item <> Nothing Then DdeFreeStringHandle(g_lInstID, Holder_Item)
            Return AdviseResult <> IntPtr.Zero
        Catch ex As Exception
            GeneralTools.Write2Log("iDDE DDE_StopAdvise ERR : " & ex.Message, True, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disables callbacks for the conversation; pausing twice is a no-op that returns True, while
    ''' pausing before init or connect logs and rethrows.
    ''' </summary>
    Public Function DDE_Pause() As Boolean
        Try
            If IsPaused = True Then Return True
            If g_lInstID = Nothing Then Throw New InvalidCastException("The DDE Is Must Init Befure Get Status Pause")
            If g_hDDEConv = Nothing Then Throw New InvalidCastException("The DDE Is Must Connect Befure Get Status Pause")
            ' EC_DISABLE makes DDEML hold back callbacks for this conversation until DDE_Resume
            ' enables them again with EC_ENABLEALL.
            Dim Success As Boolean = DdeEnableCallback(g_lInstID, g_hDDEConv, EC_DISABLE)
            If Success Then IsPaused = True
            Return Success
        Catch ex As Exception
            GeneralTools.Write2Log("iDDE DDE_Pause ERR : " & ex.Message, True, True)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Resuming when not paused returns True without a DDEML call; IsPaused clears only if
    ''' DdeEnableCallback succeeds.
    ''' </summary>
    Public Function DDE_Resume() As Boolean
        Try
            If Not (IsPaused) Then Return True
            Dim Success As Boolean = DdeEnableCallback(g_lInstID, g_hDDEConv, EC_ENABLEALL)
            If Success Then IsPaused = False
            Return Success
        Catch ex As Exception
            GeneralTools.Write2Log("iDDE DDE_Resume ERR : " & ex.Message, True, True)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A System.Timers.Timer with a 1000 ms interval; its Elapsed handler runs on a thread-pool
    ''' thread.
    ''' </summary>
    Private WithEvents Advise_Items_Timer As New Timers.Timer(1000)

    Private Sub Advise_Items_Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Advise_Items_Timer.Elapsed
        ' Stopping the timer while the dictionary is drained makes the next interval count from
        ' the end of this pass.
        Advise_Items_Timer.Stop()
        ' Locking the dictionary keeps the key enumeration and the Clear together as one step for
        ' any code that also locks Advise_Items.
        SyncLock Advise_Items
            For Each Str As String In Advise_Items.Keys
                RaiseEvent Advise(Str)
            Next
            Advise_Items.Clear()
        End SyncLock
        Advise_Items_Timer.Start()
    End Sub

#End Region

    ''' <summary>
    ''' Shared, so request and advise transactions from every instance of this class go through one
    ''' lock.
    ''' </summary>
    Private Shared LockObj As New Object

    ''' <summary>
    ''' Called from DDECallback for each XTYP_ADVDATA; callbacks stay paused while the Advise
    ''' handlers run, then resume, and the call returns True whenever it completes.
    ''' </summary>
    Public Function AddDataAdvise(ByVal ItemPtr As IntPtr) As Boolean
        DdeStatus = "MyRequest"

        ' Pausing first keeps further callbacks for this conversation from arriving while the
        ' event handlers run; if it throws, the exception reaches DDECallback and the item is not
        ' acknowledged.
        DDE_Pause()

        ' hsz2 of an XTYP_ADVDATA callback is the item's string handle, which GetItem turns into
        ' text.
        Dim Item As String = GetItem(ItemPtr)
        RaiseEvent Advise(Item)
        ' CallStopDde is a shared flag; when set, the owning control is told to disconnect from
        ' inside the callback before callbacks are resumed.
        If CallStopDde Then
            GeneralTools.Write2Log("CallStopDde Calling !!!!", True, True)
            MyDiscon.DisConnect(True)
        End If

        DDE_Resume()
        DdeStatus = ""
        Return True
    End Function

    ''' <summary>
    ''' Item names longer than the 255-character buffer come back truncated. The handle passed in
    ''' belongs to DDEML, which frees it after the callback, so it is only read here.
    ''' </summary>
    Public Function GetItem(ByVal ItemPtr As IntPtr) As String
        ' Capacity 255 is passed as cchMax, so at most that many characters, including the
        ' terminator, are copied.
        Dim Item As New System.Text.StringBuilder(255)
        DdeQueryString(g_lInstID, ItemPtr, Item, Item.Capacity, CP_WINANSI)
        GetItem = Item.ToString
    End Function
    ''' <summary>
    ''' These flags are shared by all instances; CallStopDde and IsAdvising are read on the advise
    ''' path, and this class only reads them.
    ''' </summary>
    Public Shared StopDde As Boolean = False
    Public Shared CallStopDde As Boolean = False
    Public Shared IsAdvising As Boolean = False

    ''' <summary>
    ''' Only XTYP_ADVDATA is acted on, and acknowledged with DDE_FACK once handled; every other
    ''' type falls through and returns 0.
    ''' </summary>
    Public Function DDECallback(ByVal uType As Int32, ByVal uFmt As Int32, ByVal hConv As IntPtr, ByVal hsz1 As IntPtr, ByVal hsz2 As IntPtr, ByVal hData As IntPtr, ByVal dwData1 As IntPtr, ByVal dwData2 As IntPtr) As IntPtr
        ' Any exception escaping the inner handling is logged here and the callback returns zero.
        Try
            Select Case uType
                Case XTYP_MONITOR

                Case XTYP_ADVDATA

                    Try
                        If IsConnected Then
                            ' While IsAdvising is set, incoming data is answered with
                            ' DDE_FNOTPROCESSED, which is 0, and AddDataAdvise is not called.
                            If IsAdvising Then GeneralTools.Write2Log("MyRequest Skip", True, True) : Return CType(DDE_FNOTPROCESSED, IntPtr)

                            ' The data handle hData is not read; only the item name travels on,
                            ' and the value is fetched separately by the Advise handlers.
                            AddDataAdvise(hsz2)
                            ' DDE_FACK (&H8000) tells the server the advise data was accepted.
                            Return CType(DDE_FACK, IntPtr)
                        End If
                    Catch ex As Exception
                        ' After this log the Select ends and the callback returns zero, so a
                        ' failed advise is not acknowledged.
                        GeneralTools.Write2Log("DDECallback XTYP_ADVDATA Err : " & ex.Message & " | Place : " & ex.StackTrace, True, True)
                    End Try
                'just acknoledge other DDE commands and send no response
                Case XTYP_CONNECT, XTYP_ADVSTART, XTYP_REGISTER, XTYP_UNREGISTER,
                    XTYP_XACT_COMPLETE, XTYP_CONNECT_CONFIRM, XTYP_DISCONNECT, XTYP_ERROR,
                    XTYP_EXECUTE, XTYP_WILDCONNECT, XTYP_ADVSTOP, XTYP_MASK,
                    XTYP_POKE, XTYP_REQUEST, XTYP_SHIFT


            End Select
        Catch ex As Exception
            GeneralTools.Write2Log("iDde DDECallback Err : " & ex.Message, True, True)
            ' Exit Function returns Nothing, which for IntPtr is IntPtr.Zero, the same value as
            ' the return for a type not acted on.
            Exit Function
        End Try
        Return IntPtr.Zero
    End Function

End Class
