Imports System.Web
Imports System.Configuration
Imports System.Data.OleDb

Namespace Passwordstate

    Public Class SystemSetting

        Public Shared Sub QuerySAMLSessionVariables()
            QueryIntoSession("SELECT SAMLCertificate, SAMLCertType FROM [SystemSettings]")
        End Sub

        Public Shared Sub QuerySystemSettings()
            QueryIntoSession("SELECT * FROM [SystemSettings]")
        End Sub

        ''' <summary>
        ''' Runs the query with the values bound to its "?" in order, and stores each column of the
        ''' rows read in the session under the column's name, as a string. If several rows are read,
        ''' the last one wins. Returns whether any row was read.
        ''' </summary>
        Friend Shared Function QueryIntoSession(ByVal SQL As String, ByVal ParamArray Values() As Object) As Boolean
            Using Con As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                Con.Open()

                Using Cmd As New OleDbCommand(SQL, Con)
                    For Each Value As Object In Values
                        Cmd.Parameters.AddWithValue("?", Value)
                    Next

                    Using ReadTheGrid As OleDbDataReader = Cmd.ExecuteReader
                        Dim Found As Boolean = ReadTheGrid.HasRows
                        Do While ReadTheGrid.Read()
                            For i As Integer = 0 To ReadTheGrid.FieldCount - 1
                                HttpContext.Current.Session(ReadTheGrid.GetName(i)) = ReadTheGrid(ReadTheGrid.GetName(i)).ToString
                            Next
                        Loop
                        Return Found
                    End Using
                End Using
            End Using
        End Function

    End Class
End Namespace
