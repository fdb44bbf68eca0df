' The four jobs of claActBDAvt, run through AutVerAvt as a caller runs it, against the SQL Server
' stand-in (the AVT_SERVER setting, 127.0.0.1,1433 by default), each on a fresh database made from BDAvt.sql.
Public Class TestActBDAvt
    Private ReadOnly strTodos As String = New String("1"c, 21)

    ''' <summary>
    ''' Makes a fresh base database, as the example makes one, and returns its connection string.
    ''' </summary>
    Private Function Nueva_BD() As String
        Dim strCnn As String = "Server=" & If(Environment.GetEnvironmentVariable("AVT_SERVER"), "127.0.0.1,1433") _
            & ";Database=avt" & Guid.NewGuid().ToString("N") & ";User Id=sa;Password=avt"
        Crear_BD(strCnn)
        Return strCnn
    End Function

    ''' <summary>
    ''' Runs strSql with the values as @p0, @p1 and so on; returns the first column of the first row, trimmed.
    ''' </summary>
    Private Function Ejecutar(ByVal strCnn As String, ByVal strSql As String, ByVal ParamArray strValores As String()) As String
        Using cnnBD As New SqlConnection(strCnn)
            cnnBD.Open()
            Dim cmdBD As New SqlCommand(strSql, cnnBD)
            For intA As Integer = 0 To strValores.Length - 1
                cmdBD.Parameters.AddWithValue("@p" & intA, strValores(intA))
            Next
            Return Convert.ToString(cmdBD.ExecuteScalar()).Trim()
        End Using
    End Function

    <Fact>
    Sub UpgradesABaseDatabase()
        Dim strCnn As String = Nueva_BD()
        Assert.Equal("False", New claActBDAvt().AutVerAvt(strCnn))
        Assert.Equal(strTodos, Ejecutar(strCnn, "SELECT AvtVersion_Vector FROM AvtVersion"))
        Ejecutar(strCnn, "INSERT INTO AvtCta (AvtCta_Mea, AvtCta_Fec) VALUES (@p0, CAST(@p1 AS datetime))", "0001", "2026-12-07")
        Assert.Equal("7", Ejecutar(strCnn, "SELECT aDia FROM vwAudCta WHERE aTie = @p0 AND aHorIni = @p0", "-"))
        Assert.Equal("0", Ejecutar(strCnn, "SELECT COUNT(*) FROM vwVtaLoc, vwSalidas"))
        Assert.Equal("9", Ejecutar(strCnn, "SELECT COUNT(*) FROM AvtMoc"))
        Ejecutar(strCnn, "INSERT INTO AvtVod (AvtVod_Plu, AvtVod_Moc) VALUES (@p0, @p1)", "10001", "3")
        Assert.Equal("QUEMADO", Ejecutar(strCnn, "SELECT aDesMoc FROM vwVod"))
        Ejecutar(strCnn, "INSERT INTO AvtCli VALUES (@p0, @p0, @p0, @p0)", New String("N"c, 80))
        Ejecutar(strCnn, "INSERT INTO AvtOr1 VALUES (@p0, @p1)", "1", New String("L"c, 150))
    End Sub

    <Fact>
    Sub SecondRunSkipsFlaggedSteps()
        Dim strCnn As String = Nueva_BD()
        Call New claActBDAvt().AutVerAvt(strCnn)
        Ejecutar(strCnn, "DROP VIEW vwVtaMeaLoc")
        Ejecutar(strCnn, "DROP VIEW vwSalidas")
        Assert.Equal("False", New claActBDAvt().AutVerAvt(strCnn))
        Assert.Throws(Of SqlException)(Function() Ejecutar(strCnn, "SELECT * FROM vwVtaMeaLoc"))
        Assert.Throws(Of SqlException)(Function() Ejecutar(strCnn, "SELECT * FROM vwSalidas"))
    End Sub

    <Fact>
    Sub ResumesAfterTheLastFlaggedStep()
        Dim strCnn As String = Nueva_BD()
        Ejecutar(strCnn, "UPDATE AvtVersion SET AvtVersion_Vector = @p0", "1111111111" & New String("0"c, 11))
        ' What steps 6 and 9 made and steps 11 and 18 build on.
        Ejecutar(strCnn, "ALTER TABLE AvtVod ADD AvtVod_Spl char(1)")
        Ejecutar(strCnn, "CREATE TABLE AvtOr1 (AvtOr1_Rcd char(5) NOT NULL, AvtOr1_Lin char(126))")
        Assert.Equal("False", New claActBDAvt().AutVerAvt(strCnn))
        Assert.Equal(strTodos, Ejecutar(strCnn, "SELECT AvtVersion_Vector FROM AvtVersion"))
        Assert.Equal("9", Ejecutar(strCnn, "SELECT COUNT(*) FROM AvtMoc"))
        Assert.Equal("0", Ejecutar(strCnn, "SELECT COUNT(*) FROM vwVtaLoc"))
        Assert.Throws(Of SqlException)(Function() Ejecutar(strCnn, "SELECT AvtLoc_SelCarVen FROM AvtLoc"))
    End Sub

    <Fact>
    Sub ReportsAVectorItCannotConfirm()
        Dim strCnn As String = Nueva_BD()
        Ejecutar(strCnn, "UPDATE AvtVersion SET AvtVersion_Vector = @p0", strTodos & "1")
        Assert.Equal("True", New claActBDAvt().AutVerAvt(strCnn))
        Ejecutar(strCnn, "DELETE FROM AvtVersion")
        Assert.Equal("True", New claActBDAvt().AutVerAvt(strCnn))
        Ejecutar(strCnn, "DROP TABLE AvtVersion")
        Assert.Equal("True", New claActBDAvt().AutVerAvt(strCnn))
        ' Steps 1 to 10 flagged but never run: step 11's vwVod and step 18's ALTER fail, so neither is flagged.
        strCnn = Nueva_BD()
        Ejecutar(strCnn, "UPDATE AvtVersion SET AvtVersion_Vector = @p0", "1111111111" & New String("0"c, 11))
        Assert.Equal("True", New claActBDAvt().AutVerAvt(strCnn))
        Assert.Equal("111111111101111110111", Ejecutar(strCnn, "SELECT AvtVersion_Vector FROM AvtVersion"))
    End Sub
End Class
