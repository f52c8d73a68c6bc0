' Drives one till-side client of a PosSync server from buttons on a user control, holding that
' till's operator code, sale ID, running total and tender flag as local state. Load creates and
' connects the client, so ClientName and ClientVersion must be set before the control loads. Each
' button handler calls the client and then changes the local state, and most finish by redrawing
' the labels through UpdateScreen. Server events can arrive off the UI thread, so they are
' marshalled with BeginInvoke before state or controls change. The operator list view is filled
' whole at load and on refresh, then patched one row per broadcast.
Imports Valtatia.PosSync

Public Class ucClient

    ''' <summary>
    ''' Declared WithEvents so the PosSync handlers below follow whichever client is assigned.
    ''' Setting it to Nothing after a failed load or on dispose detaches them.
    ''' </summary>
    Private WithEvents m_pscClient As PosSyncClient

    ''' <summary>
    ''' Nothing in any of these nullable fields means none is held, and UpdateScreen shows "-" for
    ''' it.
    ''' </summary>
    Private m_intOperatorCode As Integer?
    Private m_lngSaleID As Long?
    ''' <summary>
    ''' Set to zero whenever a sale is taken on and cleared together with the sale ID.
    ''' butTotalUpdate accepts a new total only while this has a value.
    ''' </summary>
    Private m_decTotal As Decimal?
    Private m_blnInTender As Boolean

    ''' <summary>
    ''' Also sent as the terminal name in every NotifyOperatorUpdated call.
    ''' </summary>
    Public Property ClientName As String
    Public Property ClientVersion As Version

#Region " PosSyncClient Management "

    Private Sub ucClient_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' The server address is fixed to the loopback interface on port 32019.
            m_pscClient = New PosSyncClient("127.0.0.1", 32019)
            m_pscClient.Connect(Me.ClientName, Me.ClientVersion)

            Dim lstOperators As List(Of OperatorStatus) = m_pscClient.RequestOperatorStatuses()
            Me.PopulateOperators(lstOperators)

            ' Starts with no sale or tender. The sale ID box is pre-filled with "0" for the Load
            ' button.
            Me.txtSaleID.Text = "0"
            Me.m_lngSaleID = Nothing
            Me.m_decTotal = Nothing
            Me.m_blnInTender = False
        Catch ex As Exception
            ' Dispose has its own Try so that a second failure during cleanup cannot hide the
            ' original exception reported below.
            Try
                Me.m_pscClient.Dispose()
            Catch
            End Try
            Me.m_pscClient = Nothing
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try


        ' Runs whether or not the connection succeeded, so the labels always show a starting
        ' state.
        Me.UpdateScreen()

    End Sub

    Private Sub ucClient_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        Try
            If Me.m_pscClient IsNot Nothing Then
                ' Disconnect comes before Dispose. The field is cleared only if both succeed.
                Me.m_pscClient.Disconnect()
                Me.m_pscClient.Dispose()
                Me.m_pscClient = Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

#End Region

#Region " User Control Event Handlers "

    Private Sub butLogIn_Click(sender As Object, e As EventArgs) Handles butLogIn.Click
        Try
            Dim intOperatorCode As Integer
            ' A code that is not a number is ignored, and no request is sent.
            If Integer.TryParse(Me.txtOperatorCode.Text, intOperatorCode) Then
                Dim polrResult As PosOperatorLogOnResult = Me.m_pscClient.RequestOperatorLogOn(intOperatorCode)
                If polrResult.Success Then
                    Me.m_intOperatorCode = intOperatorCode
                    ' The log-on result supplies the sale this operator works on, and the total
                    ' restarts at zero.
                    Me.m_lngSaleID = polrResult.SaleID
                    Me.m_decTotal = 0D

                Else
                    MsgBox("Log-in denied.")

                End If
            End If

        Catch ex As Exception
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try

        Me.UpdateScreen()

    End Sub

    ''' <summary>
    ''' Sets the operator locally without asking the server. The labels are not redrawn here, so the
    ''' change shows at the next handler that calls UpdateScreen.
    ''' </summary>
    Private Sub butOperatorForce_Click(sender As Object, e As EventArgs) Handles butOperatorForce.Click
        Dim intOperatorCode As Integer
        If Integer.TryParse(Me.txtOperatorCode.Text, intOperatorCode) Then
            Me.m_intOperatorCode = intOperatorCode
        End If
    End Sub

    Private Sub butLogOut_Click(sender As Object, e As EventArgs) Handles butLogOut.Click
        Try
            ' The server is told first. If this throws (for example, Value with no operator held),
            ' the reset below is skipped and the local state stays as it was.
            Me.m_pscClient.NotifyOperatorLoggedOff(Me.m_intOperatorCode.Value)

            Me.m_intOperatorCode = Nothing
            Me.m_lngSaleID = Nothing
            Me.m_decTotal = Nothing
            Me.m_blnInTender = False

        Catch ex As Exception
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try

        Me.UpdateScreen()

    End Sub

    ''' <summary>
    ''' Runs 26 log-on/log-off cycles (i from 0 to 25) for one code and stops at the first refused
    ''' log-on. Exit Sub then skips UpdateScreen. Local state is never changed here.
    ''' </summary>
    Private Sub butLoginSmash_Click(sender As Object, e As EventArgs) Handles butLoginSmash.Click
        Try
            Dim i As Integer

            Dim intOperatorCode As Integer
            If Integer.TryParse(Me.txtOperatorCode.Text, intOperatorCode) Then
                For i = 0 To 25
                    If Not Me.m_pscClient.RequestOperatorLogOn(intOperatorCode).Success Then
                        MsgBox("Shit's fucked.")
                        Exit Sub
                    End If

                    Me.m_pscClient.NotifyOperatorLoggedOff(intOperatorCode)

                Next
            End If

        Catch ex As Exception
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try

        Me.UpdateScreen()

    End Sub

    Private Sub butLoad_Click(sender As Object, e As EventArgs) Handles butLoad.Click
        Try
            Dim lngSaleID As Long
            If Long.TryParse(Me.txtSaleID.Text, lngSaleID) Then
                ' The sale is loaded only if the server grants ownership of it.
                If Me.m_pscClient.RequestSaleOwnership(lngSaleID) Then
                    Me.m_lngSaleID = lngSaleID
                    Me.m_decTotal = 0D
                Else
                    MsgBox("Load denied.")
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try

        Me.UpdateScreen()

    End Sub

    ''' <summary>
    ''' Like the operator force button, this sets the sale locally with no server call and no
    ''' redraw.
    ''' </summary>
    Private Sub butSaleForce_Click(sender As Object, e As EventArgs) Handles butSaleForce.Click
        Dim lngSaleID As Long
        If Long.TryParse(Me.txtSaleID.Text, lngSaleID) Then
            Me.m_lngSaleID = lngSaleID
            Me.m_decTotal = 0D
        End If
    End Sub

    Private Sub butTotalUpdate_Click(sender As Object, e As EventArgs) Handles butTotalUpdate.Click
        Try
            Dim decTotal As Decimal
            ' For example, after an unload the total is Nothing, so a typed value is ignored until
            ' a sale is held again.
            If Me.m_decTotal.HasValue AndAlso Decimal.TryParse(Me.txtTotal.Text, decTotal) Then
                Me.m_decTotal = decTotal
                ' The local total changes even with no operator, but the server hears of it only
                ' when an operator is held.
                If Me.m_intOperatorCode IsNot Nothing Then
                    Me.m_pscClient.NotifyOperatorUpdated(Me.m_intOperatorCode.Value, Me.ClientName, Me.m_lngSaleID, Me.m_decTotal, Me.m_blnInTender)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try

        Me.UpdateScreen()

    End Sub

    Private Sub butUnload_Click(sender As Object, e As EventArgs) Handles butUnload.Click
        Try
            ' Unlike completion, unloading sends no operator update, so other tills keep showing
            ' the old sale for this operator.
            Me.m_pscClient.NotifySaleUnloaded(Me.m_lngSaleID.Value)

            Me.m_lngSaleID = Nothing
            Me.m_decTotal = Nothing
            Me.m_blnInTender = False

        Catch ex As Exception
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try

        Me.UpdateScreen()

    End Sub

    Private Sub butTender_Click(sender As Object, e As EventArgs) Handles butTender.Click
        Try
            ' The tender flag changes only after the server call returns without an exception, and
            ' only then is the operator update sent.
            Me.m_pscClient.NotifySaleInTender(Me.m_lngSaleID.Value, True)

            Me.m_blnInTender = True
            If Me.m_intOperatorCode IsNot Nothing Then
                Me.m_pscClient.NotifyOperatorUpdated(Me.m_intOperatorCode.Value, Me.ClientName, Me.m_lngSaleID, Me.m_decTotal, Me.m_blnInTender)
            End If

        Catch ex As Exception
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try

        Me.UpdateScreen()

    End Sub

    Private Sub butUntender_Click(sender As Object, e As EventArgs) Handles butUntender.Click
        Try
            Me.m_pscClient.NotifySaleInTender(Me.m_lngSaleID.Value, False)

            Me.m_blnInTender = False
            If Me.m_intOperatorCode IsNot Nothing Then
                Me.m_pscClient.NotifyOperatorUpdated(Me.m_intOperatorCode.Value, Me.ClientName, Me.m_lngSaleID, Me.m_decTotal, Me.m_blnInTender)
            End If

        Catch ex As Exception
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try

        Me.UpdateScreen()

    End Sub

    Private Sub butComplete_Click(sender As Object, e As EventArgs) Handles butComplete.Click
        Try
            Me.m_pscClient.NotifySaleCompleted(Me.m_lngSaleID.Value)

            ' State is cleared before the operator update, so the server receives Nothing for the
            ' sale and total and False for tender. That marks the operator as idle.
            Me.m_lngSaleID = Nothing
            Me.m_decTotal = Nothing
            Me.m_blnInTender = False

            If Me.m_intOperatorCode IsNot Nothing Then
                Me.m_pscClient.NotifyOperatorUpdated(Me.m_intOperatorCode.Value, Me.ClientName, Me.m_lngSaleID, Me.m_decTotal, Me.m_blnInTender)
            End If

        Catch ex As Exception
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try

        Me.UpdateScreen()

    End Sub

    Private Sub butOperatorsRefresh_Click(sender As Object, e As EventArgs) Handles butOperatorsRefresh.Click
        Try
            ' Replaces the whole list with the server's current statuses.
            Dim lstOperators As List(Of OperatorStatus) = Me.m_pscClient.RequestOperatorStatuses()

            Me.PopulateOperators(lstOperators)

        Catch ex As Exception
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try

    End Sub

    Private Sub butKill_Click(sender As Object, e As EventArgs) Handles butKill.Click
        Try
            ' Changes no local state. Later calls through this client show any resulting exception
            ' in the usual message box.
            Me.m_pscClient.Debug_KillConnection()
        Catch ex As Exception
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

#End Region

#Region " PosSync Event Handlers "

    Private Sub m_pscClient_ServerRequestLogOutOperator(sender As Object, e As ServerRequestLogOutOperatorEventArgs) Handles m_pscClient.ServerRequestLogOutOperator
        ' A log-out request is refused only when it names this till's operator while the till is
        ' tendering. Setting RequestDenied is the only way the refusal reaches the server. Leaving
        ' it False lets the request go ahead; only this till's own operator is logged out here.
        If Me.m_intOperatorCode.HasValue AndAlso e.OperatorCode = Me.m_intOperatorCode.Value AndAlso Me.m_blnInTender Then
            e.RequestDenied = True

        ElseIf Me.m_intOperatorCode.HasValue AndAlso e.OperatorCode = Me.m_intOperatorCode.Value Then
            Me.LogOutOperator()

        End If
    End Sub

    Private Sub m_pscClient_ServerRequestUnloadSale(sender As Object, e As ServerRequestUnloadSaleEventArgs) Handles m_pscClient.ServerRequestUnloadSale
        ' A sale is kept only when the server names the sale loaded here and the till is
        ' tendering. A request for any other sale leaves this till's sale alone.
        If Me.m_lngSaleID.HasValue AndAlso e.SaleID = Me.m_lngSaleID.Value AndAlso Me.m_blnInTender Then
            e.RequestDenied = True

        ElseIf Me.m_lngSaleID.HasValue AndAlso e.SaleID = Me.m_lngSaleID.Value Then
            Me.UnloadSale()

        End If
    End Sub

    ''' <summary>
    ''' Broadcasts may be raised on a client thread. BeginInvoke queues the row update so that the
    ''' list view is only touched on the UI thread.
    ''' </summary>
    Private Sub m_pscClient_ServerBroadcastUserUpdated(sender As Object, e As ServerBroadcastUserUpdatedEventArgs) Handles m_pscClient.ServerBroadcastUserUpdated
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() Me.UpdateOperator(e.OperatorCode, e.Terminal, e.SaleID, e.Total, e.InTender))
        Else
            Me.UpdateOperator(e.OperatorCode, e.Terminal, e.SaleID, e.Total, e.InTender)
        End If
    End Sub

#End Region

#Region " User Control Synchronisation "

    ''' <summary>
    ''' Called from server event handlers. When off the UI thread, BeginInvoke only queues the
    ''' reset, so the event handler returns before the sale is actually cleared.
    ''' </summary>
    Private Sub UnloadSale()
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub()
                               Me.m_lngSaleID = Nothing
                               Me.m_decTotal = Nothing
                               Me.m_blnInTender = False
                               Me.UpdateScreen()
                           End Sub)
        Else
            Me.m_lngSaleID = Nothing
            Me.m_decTotal = Nothing
            Me.m_blnInTender = False
            Me.UpdateScreen()
        End If
    End Sub

    ''' <summary>
    ''' Logging the operator out also drops their sale, total and tender flag, and the reset is
    ''' queued in the same way as in UnloadSale.
    ''' </summary>
    Private Sub LogOutOperator()
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub()
                               Me.m_intOperatorCode = Nothing
                               Me.m_lngSaleID = Nothing
                               Me.m_decTotal = Nothing
                               Me.m_blnInTender = False
                               Me.UpdateScreen()
                           End Sub)
        Else
            Me.m_intOperatorCode = Nothing
            Me.m_lngSaleID = Nothing
            Me.m_decTotal = Nothing
            Me.m_blnInTender = False
            Me.UpdateScreen()
        End If
    End Sub

    ''' <summary>
    ''' Formats the total with "C2" (current culture currency, two decimals). The tender flag prints
    ''' as True or False through string concatenation.
    ''' </summary>
    Private Sub UpdateScreen()
        If Me.m_intOperatorCode IsNot Nothing Then
            Me.lblCurrentOperator.Text = "Current Operator: " & Me.m_intOperatorCode.Value
        Else
            Me.lblCurrentOperator.Text = "Current Operator: -"
        End If

        If Me.m_lngSaleID IsNot Nothing Then
            Me.lblCurrentSaleID.Text = "Current Sale ID: " & Me.m_lngSaleID.Value
        Else
            Me.lblCurrentSaleID.Text = "Current Sale ID: -"
        End If

        If Me.m_decTotal IsNot Nothing Then
            Me.lblCurrentTotal.Text = "Current Total: " & Me.m_decTotal.Value.ToString("C2")
        Else
            Me.lblCurrentTotal.Text = "Current Total: -"
        End If

        Me.lblCurrentTenderMode.Text = "Current Tender Mode: " & Me.m_blnInTender

    End Sub

    ''' <summary>
    ''' Columns are code, terminal, sale ID, total and tender, with "-" for each missing value. CObj
    ''' gives both branches of If the type Object so a number and "-" can share one expression.
    ''' </summary>
    Private Sub PopulateOperators(lstOperators As List(Of OperatorStatus))
        Me.lvOperators.Items.Clear()
        Dim lvi As ListViewItem

        For Each operatorstatus As OperatorStatus In lstOperators
            lvi = New ListViewItem(New String() {CStr(operatorstatus.OperatorCode),
                                   If(operatorstatus.TerminalName IsNot Nothing, operatorstatus.TerminalName, "-"),
                                   CStr(If(operatorstatus.SaleID.HasValue, CObj(operatorstatus.SaleID.Value), "-")),
                                   If(operatorstatus.Total.HasValue, operatorstatus.Total.Value.ToString("C2"), "-"),
                                   CStr(If(operatorstatus.InTender.HasValue, CObj(operatorstatus.InTender.Value), "-"))})
            Me.lvOperators.Items.Add(lvi)

        Next
    End Sub

    ''' <summary>
    ''' Finds the first row whose first column equals the code and rewrites columns 1 to 4 with the
    ''' same "-" rules as PopulateOperators.
    ''' </summary>
    Private Sub UpdateOperator(intOperatorCode As Integer, strTerminal As String, lngSaleID As Long?, decTotal As Decimal?, ByVal blnInTender As Boolean?)
        Dim lvi As ListViewItem

        For Each lvi In Me.lvOperators.Items
            If lvi.Text = intOperatorCode Then
                lvi.SubItems.Item(1).Text = If(strTerminal IsNot Nothing, strTerminal, "-")
                lvi.SubItems.Item(2).Text = CStr(If(lngSaleID.HasValue, CObj(lngSaleID.Value), "-"))
                lvi.SubItems.Item(3).Text = If(decTotal.HasValue, decTotal.Value.ToString("C2"), "-")
                lvi.SubItems.Item(4).Text = CStr(If(blnInTender.HasValue, CObj(blnInTender.Value), "-"))
                Exit Sub
            End If
        Next

        ' No row matched, so an operator unseen at the last refresh is appended in the same column
        ' layout.
        lvi = New ListViewItem(New String() {CStr(intOperatorCode),
                               If(strTerminal IsNot Nothing, strTerminal, "-"),
                               CStr(If(lngSaleID.HasValue, CObj(lngSaleID.Value), "-")),
                               If(decTotal.HasValue, decTotal.Value.ToString("C2"), "-"),
                               CStr(If(blnInTender.HasValue, CObj(blnInTender.Value), "-"))})
        Me.lvOperators.Items.Add(lvi)
    End Sub

#End Region

End Class
