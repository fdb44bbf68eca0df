' The library's example, doing the caller's part: its argument is the connection string. Where that
' database can't be opened yet, it makes it through master from BDAvt.sql; then it upgrades it and prints
' the result of AutVerAvt and the vector.
Public Module modEjemplo
    Sub Main(ByVal args As String())
        Dim strCnn As String = args(0)
        Using cnnBD As New SqlConnection(strCnn)
            Try
                cnnBD.Open()
                cnnBD.Close()
            Catch ex As SqlException
                ' A failed open is remembered by the pool for a while: clear it before the next.
                SqlConnection.ClearPool(cnnBD)
                Crear_BD(strCnn)
            End Try
            Console.WriteLine(New claActBDAvt().AutVerAvt(strCnn))
            cnnBD.Open()
            Console.WriteLine(New SqlCommand("SELECT AvtVersion_Vector FROM AvtVersion", cnnBD).ExecuteScalar().ToString().Trim())
        End Using
    End Sub

    ''' <summary>
    ''' Creates the database that strCnn names through master and runs BDAvt.sql in it, batch by batch.
    ''' </summary>
    Public Sub Crear_BD(ByVal strCnn As String)
        Dim csbBD As New SqlConnectionStringBuilder(strCnn)
        Dim strBD As String = csbBD.InitialCatalog
        csbBD.InitialCatalog = "master"
        Using cnnMaster As New SqlConnection(csbBD.ConnectionString)
            cnnMaster.Open()
            Call New SqlCommand("CREATE DATABASE " & strBD, cnnMaster).ExecuteNonQuery()
        End Using
        Dim strScript As String = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "BDAvt.sql"))
        Using cnnBD As New SqlConnection(strCnn)
            cnnBD.Open()
            For Each strLote As String In Regex.Split(strScript, "^GO\s*$", RegexOptions.Multiline)
                Call New SqlCommand(strLote, cnnBD).ExecuteNonQuery()
            Next
        End Using
    End Sub
End Module
