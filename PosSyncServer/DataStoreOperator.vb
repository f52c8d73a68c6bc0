' Keeps the PosSyncOperatorState table as a store of operator states. LoadOperators reads every
' row into a list of OperatorInformation, leaving a field at its default when its column is NULL.
' SaveOperators makes the table hold exactly the passed list: inside one transaction it locks the
' table while reading the existing row IDs, then pairs list items with those IDs by position,
' updating, inserting or deleting rows. Both methods open their own connection from the shared
' connection string, so callers never pass one.
Imports System.Data.SqlClient
Imports Valtatia.PosSync.Monitoring

''' <summary>
''' Represents the operator data store access functions.
''' </summary>
Public Class DataStoreOperator

	''' <summary>
	''' Private so the type is used only through its Shared methods.
	''' </summary>
	Private Sub New()

	End Sub
	''' <summary>
	''' Loads all the operator states.
	''' </summary>
	''' <returns>List of operator states.</returns>
	Public Shared Function LoadOperators() As List(Of OperatorInformation)
		Dim lstOperators As New List(Of OperatorInformation)()
		Using scConnection As New SqlConnection(modMain.Settings.ConnectionString)
			scConnection.Open()
			Dim strQuery As String = "SELECT [OperatorCode], [TerminalName], [SaleID], [Total], [InTender] FROM [PosSyncOperatorState]"
			Using scCommand As New SqlCommand(strQuery, scConnection)
				Using sdrReader As SqlDataReader = scCommand.ExecuteReader()
					Try
						While sdrReader.Read()
							Dim oinfState As New OperatorInformation()
							' OperatorCode is read without a NULL check, unlike the other columns,
							' so each row must hold a value here.
							oinfState.OperatorCode = CInt(sdrReader(0))
							If Not sdrReader.IsDBNull(1) Then
								oinfState.TerminalName = CStr(sdrReader(1))
							End If
							If Not sdrReader.IsDBNull(2) Then
								oinfState.SaleID = CType(sdrReader(2), Long?)
							End If
							If Not sdrReader.IsDBNull(3) Then
								oinfState.Total = CType(sdrReader(3), Decimal?)
							End If
							If Not sdrReader.IsDBNull(4) Then
								oinfState.InTender = CBool(sdrReader(4))
							End If
							lstOperators.Add(oinfState)
						End While
					Finally
						sdrReader.Close()
					End Try
				End Using
			End Using
			scConnection.Close()
		End Using
		Return lstOperators
	End Function

	''' <summary>
	''' Saves a list of operator states.
	''' </summary>
	Public Shared Sub SaveOperators(lstOperatorInformation As List(Of OperatorInformation))
		Dim strQuery As String

		Dim dbrReader As SqlDataReader
		Dim lstOperatorIDs As New List(Of Integer)()
		Using scConnection As New SqlConnection(modMain.Settings.ConnectionString)
			scConnection.Open()
			' All reads and writes share this transaction; if anything throws before the commit,
			' disposing it uncommitted rolls back every change and leaves the table as it was.
			Using stTransaction As SqlTransaction = scConnection.BeginTransaction()
				' Get current list of IDs in database.
				strQuery = "SELECT [ID] FROM [PosSyncOperatorState] WITH (UPDLOCK, TABLOCK)"
				' UPDLOCK and TABLOCK keep the table locked until commit, so a concurrent save
				' cannot change the set of IDs between this read and the writes below.
				Using scCommand As New SqlCommand(strQuery, scConnection, stTransaction)
					dbrReader = scCommand.ExecuteReader()
					Try
						While dbrReader.Read()
							lstOperatorIDs.Add(CInt(dbrReader(0)))
						End While
					Finally
						dbrReader.Close()
					End Try
				End Using

				' Setup queries to add state entries.
				strQuery = "INSERT INTO [PosSyncOperatorState] ([OperatorCode], [TerminalName], [SaleID], [Total], [InTender]) VALUES (@OperatorCode, @TerminalName, @SaleID, @Total, @InTender)"
				' Each command is built once with typed parameters, and only their values change
				' from row to row.
				Using scAddCommand As New SqlCommand(strQuery, scConnection, stTransaction)
					scAddCommand.Parameters.Add("@OperatorCode", SqlDbType.Int)
					scAddCommand.Parameters.Add("@TerminalName", SqlDbType.NVarChar)
					scAddCommand.Parameters.Add("@SaleID", SqlDbType.BigInt)
					scAddCommand.Parameters.Add("@Total", SqlDbType.Decimal)
					scAddCommand.Parameters.Add("@InTender", SqlDbType.Bit)
					' Setup queries to update state entries.
					strQuery = "UPDATE [PosSyncOperatorState] SET [OperatorCode] = @OperatorCode, [TerminalName] = @TerminalName, [SaleID] = @SaleID, [Total] = @Total, [InTender] = @InTender WHERE [ID] = @ID"
					Using scUpdateCommand As New SqlCommand(strQuery, scConnection, stTransaction)
						scUpdateCommand.Parameters.Add("@OperatorCode", SqlDbType.Int)
						scUpdateCommand.Parameters.Add("@TerminalName", SqlDbType.NVarChar)
						scUpdateCommand.Parameters.Add("@SaleID", SqlDbType.BigInt)
						scUpdateCommand.Parameters.Add("@Total", SqlDbType.Decimal)
						scUpdateCommand.Parameters.Add("@InTender", SqlDbType.Bit)
						scUpdateCommand.Parameters.Add("@ID", SqlDbType.Int)
						' Setup queries to delete state entries.
						strQuery = "DELETE FROM [PosSyncOperatorState] WHERE [ID] = @ID"
						Using scDeleteCommand As New SqlCommand(strQuery, scConnection, stTransaction)
							scDeleteCommand.Parameters.Add("@ID", SqlDbType.Int)
							Dim intID As Integer?
							' Walks the longer of the two lists. For example, 3 existing IDs and 5
							' operators: indexes 0 to 2 update rows and 3 to 4 insert. With 5 IDs
							' and 2 operators: 0 to 1 update and 2 to 4 delete.
							For I As Integer = 0 To Math.Max(lstOperatorIDs.Count, lstOperatorInformation.Count) - 1
								Dim oinf As OperatorInformation
								If I < lstOperatorInformation.Count Then
									oinf = lstOperatorInformation(I)
								Else
									oinf = Nothing
								End If
								If I < lstOperatorIDs.Count Then
									intID = lstOperatorIDs(I)
								Else
									intID = Nothing
								End If

								If oinf IsNot Nothing Then
									If intID IsNot Nothing Then
										' Update
										scUpdateCommand.Parameters("@OperatorCode").Value = oinf.OperatorCode
										' Nothing is swapped for DBNull.Value so that an absent
										' name is written as SQL NULL.
										scUpdateCommand.Parameters("@TerminalName").Value = If(oinf.TerminalName, DBNull.Value)
										scUpdateCommand.Parameters("@SaleID").Value = If(oinf.SaleID, DBNull.Value)
										scUpdateCommand.Parameters("@Total").Value = If(oinf.Total, DBNull.Value)
										scUpdateCommand.Parameters("@InTender").Value = oinf.InTender
										' Rows are matched by position, not by operator, so an
										' existing row may take a different operator's values.
										scUpdateCommand.Parameters("@ID").Value = intID
										scUpdateCommand.ExecuteNonQuery()
									Else
										' Add
										scAddCommand.Parameters("@OperatorCode").Value = oinf.OperatorCode
										scAddCommand.Parameters("@TerminalName").Value = If(oinf.TerminalName, DBNull.Value)
										scAddCommand.Parameters("@SaleID").Value = If(oinf.SaleID, DBNull.Value)
										scAddCommand.Parameters("@Total").Value = If(oinf.Total, DBNull.Value)
										scAddCommand.Parameters("@InTender").Value = oinf.InTender
										scAddCommand.ExecuteNonQuery()
									End If
								Else
									' An index past the end of the list but within the ID list
									' marks a surplus row.
									If intID IsNot Nothing Then
										' Delete
										scDeleteCommand.Parameters("@ID").Value = intID
										scDeleteCommand.ExecuteNonQuery()
									End If
								End If
							Next
						End Using
					End Using
				End Using

				' Committed only after every row is written, which also releases the table lock.
				stTransaction.Commit()
			End Using
			scConnection.Close()
		End Using
	End Sub
End Class
