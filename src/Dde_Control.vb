''' <summary>
''' Reads bond values from a DDE server through two Dde_Agent objects: the hot one raises Advise
''' with an item name, and the cold one serves every value request. Construction stores service and
''' topic, then Connect, SetBonds and SetFields come before GetSnapShot or StartHotLink, and
''' DisConnect ends the session. Each value read becomes a line prefixed by the bond's type and is
''' passed to GeneralTools.WriteAdvice, with AdviseWrite and Advise raised for listeners.
''' </summary>
Public Class Dde_Control
    Dim WithEvents HotiDDE As New Dde_Agent(Me) 'Advise  Object
    Dim WithEvents ColdiDDE As New Dde_Agent(Nothing) 'Request Object

    ''' <summary>
    ''' Shared, so every instance connects with the values set last by any instance.
    ''' </summary>
    Private Shared iService As String
    Private Shared iTopic As String

    ''' <summary>
    ''' The first type given for an ID is kept; type 1 marks a bond read as a line of fields, and a
    ''' bond with an empty type is never advised.
    ''' </summary>
    Private BondList As New Dictionary(Of String, String) 'Bond ID , Bond Type
    ''' <summary>
    ''' This order is the column order of the lines built by GetLineDataByCold.
    ''' </summary>
    Private FieldsList As New List(Of String)

    Public Event Advise(ByVal Item As String, ByVal Value As String)
    Public Event AdviseWrite()
    Public Event DisConnected()


    Public Sub New(ByVal Service As String, ByVal Topic As String)

        SetDDECon(Service, Topic)
    End Sub

    ''' <summary>
    ''' The hot agent is tried only after the cold one connects, and the stop flag is cleared only
    ''' when both do.
    ''' </summary>
    Public Function Connect() As Boolean
        GeneralTools.ClearContextFiles()
        If ColdiDDE.DDE_Connect(iService, iTopic) Then
            If HotiDDE.DDE_Connect(iService, iTopic) Then
                Dde_Agent.StopDde = False
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Public Function DisConnect(Optional ByVal StopAnyWay As Boolean = False) As Boolean
        ' While the agent reports a status, an unforced call only flags a stop request and returns
        ' False, leaving both links up.
        If Dde_Agent.DdeStatus <> "" AndAlso Not StopAnyWay Then
            Dde_Agent.CallStopDde = True
            Return False
        End If

        Dde_Agent.StopDde = True
        StopHotLink(StopAnyWay)

        ColdiDDE.DDE_Uninit()

        HotiDDE.DDE_Uninit()

        RaiseEvent DisConnected()

        Return True
    End Function

    Public Function GetSnapShot() As Boolean
        ' The hot agent stays paused for the whole loop and is resumed on both exit paths.
        HotiDDE.DDE_Pause()
        For Each Item In Me.BondList.Keys

            Dim Value As String = ""
            ' Type-1 keys drop the text "time" to get the bond ID, so "time123" reads bond "123";
            ' other keys come back as "key||value".
            If BondList(Item) = 1 Then
                Dim Bond = Item.Replace("time", "")
                Value = GetLineDataByCold(Bond)
            Else
                Value = GetDataByCold(Item)
                If Value <> "" AndAlso Value <> "Conn_Bug!" Then Value = Item & "||" & Value
            End If

            If Value <> "" Then
                ' Conn_Bug! ends the snapshot after the marker itself is written to the output
                ' file, and advise handling goes on.
                If Value = "Conn_Bug!" Then
                    GeneralTools.WriteAdvice(Value)
                    HotiDDE.DDE_Resume()
                    Return False
                End If

                Value = BondList(Item) + " " + Value
                If GeneralTools.WriteAdvice(Value) Then
                    RaiseEvent Advise("", "")
                    RaiseEvent AdviseWrite()
                End If
            End If
        Next

        GeneralTools.WriteAdvice("Msg : Finish SnapShot")
        GeneralTools.Write2Log("============= Finish SnapShot =============")
        HotiDDE.DDE_Resume()
        Return True
    End Function

    Public Function SetDDECon(ByVal Service As String, ByVal Topic As String) As Boolean
        iService = Service
        iTopic = Topic

        Return True
    End Function

    Public Function SetBonds(ByVal Bonds As String, ByVal Type As String) As Boolean
        For Each Item In Bonds.Split(",")
            If Not BondList.ContainsKey(Item) Then
                BondList.Add(Item, Type)
            End If
        Next
        Return True
    End Function

    Public Function SetFields(ByVal Fields As String) As Boolean
        For Each Item In Fields.Split(",")
            If Not FieldsList.Contains(Item) Then
                FieldsList.Add(Item)
            End If
        Next
        Return True
    End Function

    Public Function StartHotLink() As Boolean
        GeneralTools.Write2Log("StartHotLink")
        Dim ErrCount As Integer = 0
        Dde_Agent.IsAdvising = True
        HotiDDE.DDE_Pause()
        For Each Item In BondList.Keys
            ' CInt rounds half to even, so with 25 bonds the limit is 2 and a third failure stops
            ' the loop at the next key; a failure on the last key never aborts.
            If ErrCount > CInt(BondList.Count / 10) Then
                HotiDDE.DDE_Resume()
                Dde_Agent.IsAdvising = False
                Return False
            End If

            If Not BondList(Item) = "" Then
                If Not HotiDDE.DDE_StartAdvise(Item) Then
                    ErrCount = ErrCount + 1
                End If
            End If
        Next
        HotiDDE.DDE_Resume()
        Dde_Agent.IsAdvising = False
        GeneralTools.Write2Log("/ StartHotLink")
        Return True
    End Function

    Private Function StopHotLink(Optional ByVal StopAnyWay As Boolean = False) As Boolean
        GeneralTools.Write2Log("StopHotLink")
        ' Advise is stopped for every bond, including the empty-type ones that StartHotLink
        ' skipped.
        Dde_Agent.IsAdvising = True
        ColdiDDE.Abandon()
        HotiDDE.Abandon()

        For Each Item In BondList.Keys
            HotiDDE.DDE_StopAdvise(Item, StopAnyWay)
        Next
        Dde_Agent.IsAdvising = False
        GeneralTools.Write2Log("/ StopHotLink")
        Return True
    End Function

    ''' <summary>
    ''' The cold agent is resumed only for this one request, then abandoned and paused again.
    ''' </summary>
    Private Sub iDDE_Advise(ByVal Item As String) Handles HotiDDE.Advise

        If Not BondList(Item) = 1 Then
            ColdiDDE.DDE_Resume()
            Dim Value As String = GetDataByCold(Item)
            ColdiDDE.Abandon()
            ColdiDDE.DDE_Pause()

            If Not Value = "" Then
                Value = BondList(Item) + " " + Item + "||" + Value
                If GeneralTools.WriteAdvice(Value) Then
                    RaiseEvent AdviseWrite()
                End If
            End If
            RaiseEvent Advise("", "")
            Return
        End If

        Dim Bond = Item.Replace("time", "")
        Dim LineValue = ""
        Try
            ColdiDDE.DDE_Resume()
            LineValue = GetLineDataByCold(Bond)

            ColdiDDE.Abandon()
            ColdiDDE.DDE_Pause()

            ' An empty line value still writes "1 ", since WriteAdvice rejects only an empty
            ' string; Advise is raised whether or not anything was written.
            If GeneralTools.WriteAdvice("1 " & LineValue) Then
                RaiseEvent AdviseWrite()
            End If
        Catch ex As Exception

            GeneralTools.Write2Log("iDDE_Advise Err : " & ex.Message)

        End Try

        RaiseEvent Advise("", "")

    End Sub

    Public Function GetLineDataByCold(ByVal BondID As String) As String
        Dim retV As String = ""
        ' A "Conn_Bug!" reply ends the line, an empty "time" value discards it, other empty values
        ' are skipped, and each kept value loses its last character; ID "AB1" with fields time and
        ' px gives "AB1     ,<time>,<px>".
        For Each Fld As String In FieldsList
            Dim Value As String = ColdiDDE.dde_Request(Fld & BondID).Trim

            If Value = "Conn_Bug!" Then
                Return Value
            End If

            If Fld = "time" AndAlso Value = "" Then
                Return ""
            End If
            If Value <> "" Then
                Value = Value.Remove(Value.Length - 1)
                If retV <> "" Then
                    retV = retV + "," + Value
                Else
                    retV = BondID.PadRight(8, " ") + "," + Value
                End If
            End If
        Next
        Return retV
    End Function

    Public Function GetDataByCold(ByVal Item As String) As String
        ' The value's terminating zero byte is dropped, as GetLineDataByCold drops it.
        Return ColdiDDE.dde_Request(Item).Trim.TrimEnd(ControlChars.NullChar)
    End Function

End Class
