' Loads instrument lists and DDE field names from CSV files, opens a DDE connection through
' Dde_Control, registers the lists and fields, takes a snapshot and starts a hot link. A timer
' then polls for a Disconnect.txt file to shut down. The connection's Advise and AdviseWrite
' events each bump an on-screen counter. Any failure while loading or connecting writes an advice
' message and closes the form.
Imports System.IO

Public Class StartUp

    Private WithEvents iDDE As Dde_Control
    Private BondLists As String = ""
    Private BondConv As String = ""
    Private BondFxRates As String = ""
    Private BondDollarFuture As String = ""
    Private BondEtf As String = ""
    Private BondFields As String = ""

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub StartUp_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Removing Disconnect.txt first keeps a leftover stop file from closing the form on the
        ' first timer tick.
        InitFiles()
        GeneralTools.Write2Log("Ver : " & Application.ProductVersion, True, True)
        BondLists = LoadBondList("--Bonds--")
        BondConv = LoadBondList("--Convs--")
        BondFxRates = LoadBondList("--FxRates--")
        BondDollarFuture = LoadBondList("--DollarFuture--")
        BondEtf = LoadBondList("--ETF--")
        BondFields = LoadBondFields()
        ' Only the bond list and the field list are required; the other four categories may come
        ' back empty.
        If BondLists = "" OrElse BondFields = "" Then
            GeneralTools.WriteAdvice("Msg : התחברות נכשלה רשימות שגויות")
            Me.Close()
            Exit Sub
        End If
        Dim Con As String
        Dim Topic As String
        ' The first two lines of DdeConnect.Inf give the server and topic; a missing file or one
        ' with fewer than two lines uses the built-in defaults.
        If File.Exists("DdeConnect.Inf") = True Then
            Dim Lines() As String = File.ReadAllLines("DdeConnect.Inf")
            If Lines.Length >= 2 Then
                Con = Lines(0)
                Topic = Lines(1)
            Else
                Con = "megama"
                Topic = "tbl"
            End If
        Else
            Con = "megama"
            Topic = "tbl"
        End If
        iDDE = New Dde_Control(Con, Topic)
        If iDDE.Connect = True Then
            ' Each category is registered with its own index, 1 to 5, before the fields, snapshot
            ' and hot link.
            iDDE.SetBonds(BondLists, 1)
            iDDE.SetBonds(BondConv, 2)
            iDDE.SetBonds(BondFxRates, 3)
            iDDE.SetBonds(BondDollarFuture, 4)
            iDDE.SetBonds(BondEtf, 5)
            iDDE.SetFields(BondFields)
            iDDE.GetSnapShot()
            If iDDE.StartHotLink = False Then
                iDDE.DisConnect(False)
                iDDE = Nothing
                GeneralTools.WriteAdvice("Msg : התחברות נכשלה עקב חיבורי DDE שגויים")
                Me.Close()
            End If
            Con_Timer.Start()
        Else
            GeneralTools.WriteAdvice("Msg : התחברות נכשלה אנא בדוק תוכנת מגמה פעילה")
            Me.Close()
        End If
    End Sub

    Private Delegate Function CountAdviseDelegate() As Object
    Private Delegate Function CountAdviseWriteDelegate() As Object

    Public Function InitFiles() As Boolean
        File.Delete("DDeLog.Txt")
        File.Delete("Disconnect.txt")
        File.Delete("DdeOutPut.Txt")
        Return True
    End Function

    ''' <summary>
    ''' Returns the lines under the header equal to Category, each followed by a comma; lines before
    ''' the first header are skipped. For lines "--Bonds--", "A", "B", "--Convs--", "C" and Category
    ''' "--Bonds--" the result is "A,B,". A missing file gives "".
    ''' </summary>
    Public Function LoadBondList(ByVal Category As String) As String
        Dim BondList As String = ""
        Dim FileName As String = "BondList.csv"
        If File.Exists(FileName) = False Then Return ""
        Dim Lines() As String = File.ReadAllLines(FileName)
        Dim Read As Boolean = False
        For Each Line As String In Lines
            If Line.StartsWith("--") Then
                If Line = Category Then
                    Read = True
                Else
                    Read = False
                End If
            ElseIf Read = True Then
                BondList &= Line & ","
            End If
        Next
        Return BondList
    End Function

    Public Function LoadBondFields() As String
        Dim FieldList As String = ""
        Dim FileName As String = "DdeFields.csv"
        If File.Exists(FileName) = False Then Return ""
        Dim Lines() As String = File.ReadAllLines(FileName)
        For Each Line As String In Lines
            ' Every line, blank ones included, gets a trailing comma; an empty or missing file
            ' gives "", which makes the load fail.
            FieldList &= Line & ","
        Next
        Return FieldList
    End Function

    Private Sub Con_Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Con_Timer.Tick
        ' Tag works as a busy flag and must be True for the check to run. The timer is stopped and
        ' Tag cleared during the check, then both are restored.
        If Con_Timer.Tag Then
            Con_Timer.Stop()
            Con_Timer.Tag = False
            If File.Exists("Disconnect.txt") = True Then
                iDDE.DisConnect(False)
                Me.Close()
            End If
            Con_Timer.Start()
            Con_Timer.Tag = True
        End If
    End Sub

    Private Sub iDDE_Advise(ByVal Item As String, ByVal Value As String) Handles iDDE.Advise
        CountAdvise()
    End Sub

    Function CountAdvise() As Boolean
        ' Events may arrive off the UI thread, so the call re-runs itself on the label's thread
        ' and returns False. The count only advances while the label text is numeric.
        If lb_Count.InvokeRequired = True Then
            Dim MyDelegate As New CountAdviseDelegate(AddressOf CountAdvise)
            lb_Count.Invoke(MyDelegate, New Object() {})
            Return False
        End If
        If IsNumeric(lb_Count.Text) = True Then
            lb_Count.Text = CInt(lb_Count.Text) + 1
        End If
        Return True
    End Function

    Private Sub iDDE_AdviseWrite() Handles iDDE.AdviseWrite
        CountAdviseWrite()
    End Sub

    Function CountAdviseWrite() As Boolean
        ' Same thread handling as CountAdvise, applied to the second counter.
        If lb_Count1.InvokeRequired = True Then
            Dim MyDelegate As New CountAdviseWriteDelegate(AddressOf CountAdviseWrite)
            lb_Count1.Invoke(MyDelegate, New Object() {})
            Return False
        End If
        If IsNumeric(lb_Count1.Text) = True Then
            lb_Count1.Text = CInt(lb_Count1.Text) + 1
        End If
        Return True
    End Function

End Class
