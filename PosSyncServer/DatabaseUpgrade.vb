' Brings the SQL Server database up to the schema embedded in the assembly as a resource. It loads
' the expected schema, reads the live schema of the same tables, generates upgrade scripts from
' the difference, and runs them in one transaction, so a failure undoes every script.
Imports Valtatia.DatabaseUpgrade
Imports Valtatia.PosSync

Public Class DatabaseUpgrade

    Public Shared Sub DoDatabaseUpgrade()
        Dim db As Database
        Using o = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PosSyncServer.Database.xml")
            db = Schema.LoadSchema(o)
        End Using

        Dim scripts As List(Of String)
        Using cnLocal As New SqlClient.SqlConnection(Settings.ConnectionString)
            cnLocal.Open()
            Using trnLocal = cnLocal.BeginTransaction
                Try
                    ' Only tables named in the embedded schema are read from the database.
                    Dim tThisSchema = Schema.GetDatabaseSchema(cnLocal, trnLocal, db.Tables.Select(Function(tTable) tTable.TableName).ToList)
                    scripts = Schema.GenerateUpgradeScripts(tThisSchema, db)

                    For iCurrScript = 0 To scripts.Count - 1
                        Using cmd As New SqlClient.SqlCommand(scripts(iCurrScript), cnLocal, trnLocal)
                            ' Allows 300 seconds per script, for slow schema changes on large
                            ' tables.
                            cmd.CommandTimeout = 300
                            cmd.ExecuteNonQuery()
                        End Using
                    Next

                    trnLocal.Commit()
                Catch
                    trnLocal.Rollback()
                    ' Rethrows after rollback so the caller still sees the original error.
                    Throw
                End Try
            End Using
            cnLocal.Close()
        End Using
    End Sub

End Class
