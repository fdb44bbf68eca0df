' Brings a SQL Server database schema up to a fixed level by applying twenty-one numbered groups
' of DDL statements. Progress is kept in a character vector stored in table AvtVersion, where
' position n holds "1" once group n has been applied. AutVerAvt stores the connection string and
' calls Verifica_Version. For each group, Verifica_Version reads the vector through
' Leer_TablaVersion, runs the group's statements one at a time through Actualiza_BDAvt, sets the
' position in memory and writes the whole vector back. The helpers talk only through the shared
' fields strVersion (the SQL to run), strVector and bolError (the outcome of the last call), so
' each statement must be placed in strVersion just before its call and bolError read right after
' it.
Imports System.Data.SqlClient

Public Class claActBDAvt
    ''' <summary>
    ''' Shared by Leer_TablaVersion and Actualiza_BDAvt. Each call assigns the connection string,
    ''' opens the connection, and closes and disposes it in its Finally block, so no call leaves it
    ''' open for the next one.
    ''' </summary>
    Dim cnnBDAvt As SqlConnection = New SqlConnection
    ''' <summary>
    ''' Kept apart from cnnBDAvt for Alta_Motivos, which opens it once, runs all nine inserts on it
    ''' and then closes it.
    ''' </summary>
    Dim cnnBDAvtMoc As SqlConnection = New SqlConnection
    Dim dapVersion As SqlDataAdapter = New SqlDataAdapter
    Dim dasVersion As New DataSet
    Dim cmdVersion As SqlCommand = New SqlCommand
    Dim darVersion As SqlDataReader
    ''' <summary>
    ''' SQL text of the next statement to run. Actualiza_BDAvt executes whatever it holds, and
    ''' Leer_TablaVersion overwrites it with its own SELECT, so each step must assign it again after
    ''' reading the vector.
    ''' </summary>
    Dim strVersion As String
    Dim dapCdx As SqlDataAdapter = New SqlDataAdapter
    ''' <summary>
    ''' INSERT text built by Alta_Motivos and executed by Actualiza_datosMoc.
    ''' </summary>
    Dim strDatos As String
    Dim cmdDatos As New SqlCommand
    Dim dapDatos As SqlDataAdapter = New SqlDataAdapter
    ''' <summary>
    ''' Program Files folder path, picked in AutVerAvt from the reported processor architecture.
    ''' </summary>
    Dim strPF As String
    ''' <summary>
    ''' Trimmed first column of the first AvtVersion row. Character n is "1" once step n is applied.
    ''' Each step changes it in memory, and the UPDATE then writes it back whole.
    ''' </summary>
    Dim strVector As String
    ''' <summary>
    ''' Description text inserted with each AvtMoc row.
    ''' </summary>
    Dim strDes As String
    ''' <summary>
    ''' Connection string passed to AutVerAvt. Both connections use it.
    ''' </summary>
    Dim modstrcnnBDAvt As String
    ''' <summary>
    ''' Outcome of the most recent read or statement, and after Validar_Version the overall result.
    ''' Every helper call overwrites it, so it has to be tested right after the call it refers to.
    ''' </summary>
    Dim bolError As Boolean
    ''' <summary>
    ''' Number of "1" characters in the vector, counted by Validar_Version.
    ''' </summary>
    Dim intVer As Integer

    ''' <summary>
    ''' Entry point. It returns bolError, a Boolean that implicit conversion turns into its string
    ''' form, so the caller gets "False" when all 21 flags are counted and "True" otherwise.
    ''' Validar_Version sets bolError last, so earlier failures matter only through the flags they
    ''' left unset.
    ''' </summary>
    Function AutVerAvt(ByVal modstrcnnBDAvtIn As String) As String
        modstrcnnBDAvt = modstrcnnBDAvtIn
        ' When the variable reports "AMD64", the ProgramFiles(x86) variable is read. Any other
        ' value, including Nothing when the variable is absent, falls through to the programfiles
        ' variable.
        strPF = Environment.GetEnvironmentVariable("processor_architecture")
        If strPF = "AMD64" Then
            strPF = Environment.GetEnvironmentVariable("programfiles(x86)")
        Else
            strPF = Environment.GetEnvironmentVariable("programfiles")
        End If
        Verifica_Version()
        Return bolError
    End Function

    ''' <summary>
    ''' Each step re-reads the vector, tests its own position, runs its DDL, then writes the vector
    ''' back, with its flag set only if its last statement succeeded. If a run stops partway, or a
    ''' step fails, the next run resumes at the first unflagged step.
    ''' </summary>
    Sub Verifica_Version()
        ' Step 1. Leer_TablaVersion sets bolError from its own read, so a failed write-back in an
        ' earlier step does not block this one; only a failed read skips it. If the column already
        ' exists, the ALTER fails, position 1 stays as stored, and the vector is written back
        ' unchanged, so the step is tried again on the next run.
        Leer_TablaVersion()
        If bolError = False Then
            ' The Mid function returns an empty string when the vector is shorter than the
            ' position, so a short vector treats the step as pending.
            If Mid(strVector, 1, 1) <> "1" Then
                strVersion = "ALTER TABLE AvtLoc ADD AvtLoc_SelCarVen char(1)"
                Actualiza_BDAvt()
                ' The Mid statement overwrites one character in place and never lengthens the
                ' string, so a stored vector must already reach position n for that step's flag to
                ' be recorded.
                If bolError = False Then Mid(strVector, 1, 1) = "1"
                ' The UPDATE has no WHERE clause, so every AvtVersion row receives the vector;
                ' Leer_TablaVersion reads only the first row. The write happens even when the step
                ' failed, and then stores the vector unchanged. PreparaStr wraps it in single
                ' quotes.
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                ' The result of this write is left in bolError, but the next Leer_TablaVersion
                ' replaces it. A failed write only means the stored flag is still unset, so the
                ' database still shows the step as pending.
                Actualiza_BDAvt()
            End If
        End If

        ' Step 2. On a database where vwVtaMeaLoc does not exist, the DROP fails, and the CREATE
        ' that follows alone decides the flag.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 2, 1) <> "1" Then
                strVersion = "DROP VIEW vwVtaMeaLoc"
                Actualiza_BDAvt()
                ' aNom is a one-character literal holding a double quote (Chr(34)) inside single
                ' quotes. The 0.0000 columns are constants. GROUP BY aMea, aLoc yields one row per
                ' pair, with the count of aCta and the sums of aCan and aImp.
                strVersion = "CREATE VIEW vwVtaMeaLoc AS " _
                    & "SELECT aMea AS aCve, '" & Chr(34) & "' AS aNom, " _
                    & "COUNT(aCta) AS aPlu, " _
                    & "SUM(aCan) AS aCan, " _
                    & "SUM(aImp) AS aImp, " _
                    & "0.0000 AS aAju, " _
                    & "0.0000 AS aTot, " _
                    & "0.0000 AS aPor, " _
                    & "0.0000 AS aPaj, " _
                    & "aLoc " _
                    & "FROM vwPlus18 " _
                    & "GROUP BY aMea, aLoc "
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 2, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 3. vwLoc selects AvtLoc_SelCarVen from step 1 and the Ema and CC columns added
        ' here, so its CREATE succeeds only once all of those columns exist; that CREATE alone
        ' sets the flag.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 3, 1) <> "1" Then
                strVersion = "ALTER TABLE AvtPrm ADD AvtPrm_SvrSmtp char(40)"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtPrm ADD AvtPrm_CveSmtp char(1)"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtPrm ADD AvtPrm_SegSmtp char(1)"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtPrm ADD AvtPrm_PtoSmtp char(5)"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtPrm ADD AvtPrm_DeEmi char(80)"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtPrm ADD AvtPrm_PswEmi char(20)"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtPrm ADD AvtPrm_AsuEmi char(80)"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtPrm ADD AvtPrm_MsgEmi text"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtLoc ADD AvtLoc_Ema char(100)"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtLoc ADD AvtLoc_CC char(100)"
                Actualiza_BDAvt()
                strVersion = "DROP VIEW vwLoc"
                Actualiza_BDAvt()
                ' Example: on a rerun where every ALTER fails because its column already exists,
                ' the DROP and the CREATE still succeed, and position 3 is set.
                strVersion = "CREATE VIEW vwLoc AS " _
                    & "SELECT AvtLoc_Cve AS aCve, AvtLoc_Des AS aDes, AvtLoc_Url AS aUrl, " _
                    & "AvtLoc_Emp AS aEmp, AvtLoc_Dom AS aDom, AvtLoc_Col AS aCol, " _
                    & "AvtLoc_Ciu AS aCiu, AvtLoc_Rfc AS aRfc, AvtLoc_Iva AS aIva, " _
                    & "AvtLoc_Inc AS aInc, AvtLoc_VecSup AS aVec, " _
                    & "AvtLoc_SelCarVen AS aSelCar, AvtLoc_Ema AS aEma, " _
                    & "AvtLoc_CC AS aCC " _
                    & "FROM AvtLoc"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 3, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 4 defines vwAudCta. Steps 8 and 15 drop and recreate it with more columns. When all
        ' three are pending they run in that order, and step 15's definition is the one that
        ' remains.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 4, 1) <> "1" Then
                strVersion = "DROP VIEW vwAudCta"
                Actualiza_BDAvt()
                ' The LEFT OUTER JOIN keeps every AvtCta row. Where AvtCta_Mea has no matching
                ' AvtEmp_Cve, aNol and aNoc come back NULL. The 0.0000 and '-' columns are
                ' constants.
                strVersion = "CREATE VIEW vwAudCta AS SELECT " _
                    & "AvtCta.AvtCta_Fol AS aFol, " _
                    & "AvtCta.AvtCta_Cta AS aCta, " _
                    & "AvtCta.AvtCta_Hor AS aHor, " _
                    & "AvtCta.AvtCta_Loc AS aLoc, " _
                    & "AvtCta.AvtCta_Mea AS aMea, " _
                    & "AvtCta.AvtCta_Nma AS aNma, " _
                    & "AvtCta.AvtCta_Cla AS aCla, " _
                    & "AvtCta.AvtCta_Car AS aCar, " _
                    & "AvtCta.AvtCta_Iva AS aIva, " _
                    & "0.0000 AS aPro, " _
                    & "AvtCta.AvtCta_Cob AS aCob, " _
                    & "AvtCta.AvtCta_Cam AS aCam, " _
                    & "0.0000 AS a91, " _
                    & "0.0000 AS a92, " _
                    & "0.0000 AS a93, " _
                    & "0.0000 AS a94, " _
                    & "0.0000 AS a95, " _
                    & "0.0000 AS a96, " _
                    & "0.0000 AS a97, " _
                    & "0.0000 AS a98, " _
                    & "0.0000 AS a99, " _
                    & "0.0000 AS aAbi, " _
                    & "AvtCta.AvtCta_Pos AS aPos, " _
                    & "AvtCta.AvtCta_Per AS aPer, " _
                    & "AvtCta.AvtCta_Caj AS aCaj, " _
                    & "AvtCta.AvtCta_Hco AS aHco, " _
                    & "AvtCta.AvtCta_Cli AS aCli, " _
                    & "'-' AS aNomCli, " _
                    & "AvtEmp.AvtEmp_Nol AS aNol, " _
                    & "AvtEmp.AvtEmp_Noc AS aNoc, " _
                    & "'-' AS aNom, " _
                    & "'-' AS aPosCob, " _
                    & "'-' AS aHorCob, " _
                    & "AvtCta.AvtCta_Reg AS aRcd, " _
                    & "AvtCta.AvtCta_Ptr AS aPtr, " _
                    & "AvtCta.AvtCta_Trf AS aTrf, " _
                    & "AvtCta.AvtCta_Ct2 AS aCt2, " _
                    & "'-' AS aNca, " _
                    & "AvtCta.AvtCta_Not AS aNot, " _
                    & "0.00 AS aTot, " _
                    & "AvtCta.AvtCta_Fec AS aFec " _
                    & "FROM AvtCta " _
                    & "LEFT OUTER JOIN AvtEmp " _
                    & "ON AvtCta.AvtCta_Mea = AvtEmp.AvtEmp_Cve "
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 4, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 5 has a single CREATE TABLE and no DROP, so if AvtEmpX already exists the CREATE
        ' fails and position 5 stays unset.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 5, 1) <> "1" Then
                strVersion = "CREATE TABLE AvtEmpX (" _
                    & "AvtEmpX_Cve char(4) NOT NULL, " _
                    & "PRIMARY KEY (AvtEmpX_Cve))"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 5, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 6 adds AvtVod_Spl and then rebuilds vwVod and vwPluCanc, which both read it. Only
        ' the CREATE of vwPluCanc decides the flag, so the step can be marked even if the vwVod
        ' rebuild failed.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 6, 1) <> "1" Then
                strVersion = "ALTER TABLE AvtVod ADD AvtVod_Spl char(1)"
                Actualiza_BDAvt()
                strVersion = "DROP VIEW vwVod"
                Actualiza_BDAvt()
                ' The SUBSTRING columns take the first 1, 2 and 3 characters of the PLU. For
                ' example, PLU "12345" gives aSup "1", aCat "12" and aSub "123".
                strVersion = "CREATE VIEW vwVod AS SELECT " _
                    & "AvtVod_Plu AS aPlu, " _
                    & "SUBSTRING(AvtVod_Plu, 1, 1) AS aSup, " _
                    & "SUBSTRING(AvtVod_Plu, 1, 2) AS aCat, " _
                    & "SUBSTRING(AvtVod_Plu, 1, 3) AS aSub, " _
                    & "AvtVod_Hor AS aHor, " _
                    & "AvtVod_Fec AS aFec, " _
                    & "AvtVod_Pos AS aPos, " _
                    & "AvtVod_Cta AS aCta, " _
                    & "AvtVod_Not AS aNot, " _
                    & "AvtVod_Qty AS aQty, " _
                    & "AvtVod_Vod AS aVod, " _
                    & "AvtVod_Noc AS aNoc, " _
                    & "AvtVod_Can AS aCan, " _
                    & "AvtVod_Imp AS aImp, " _
                    & "AvtVod_Des AS aDes, " _
                    & "AvtVod_Mea AS aMea, " _
                    & "AVtVod_Meo AS aMeo, " _
                    & "AvtVod_Loc AS aLoc, " _
                    & "AvtVod_Ger AS aGer, " _
                    & "AvtVod_Pro AS aPro, " _
                    & "'-' AS aNol, " _
                    & "'-' AS aNomMro, " _
                    & "'-' AS aNomGte, " _
                    & "AvtVod_Rcd AS aRcd, " _
                    & "AvtVod_Ptr AS aPtr, " _
                    & "AvtVod_Spl as aSpl " _
                    & "FROM AvtVod"
                Actualiza_BDAvt()
                strVersion = "DROP VIEW vwPluCanc"
                Actualiza_BDAvt()
                ' Sums quantity and amount for each combination of PLU, Rcd, Ptr, Loc and Spl. For
                ' example, two cancellations of one PLU with the same other keys and amounts 10
                ' and 5 give a single row with aImp 15.
                strVersion = "CREATE VIEW vwPluCanc AS SELECT " _
                    & "AvtVod_Plu AS aPlu, " _
                    & "'-' AS aNoc, " _
                    & "'-' AS aNol, " _
                    & "SUM(AvtVod_Can) AS aCan, " _
                    & "SUM(AvtVod_Imp) AS aImp, " _
                    & "AvtVod_Rcd AS aRcd, " _
                    & "AvtVod_Ptr AS aPtr, " _
                    & "AvtVod_Loc AS aLoc, " _
                    & "AvtVod_Spl AS aSpl " _
                    & "FROM AvtVod " _
                    & "GROUP BY AvtVod_Plu, AvtVod_Rcd, AvtVod_Ptr, AvtVod_Loc, AvtVod_Spl"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 6, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 7 creates table AvtSpl and view vwSpl, which uses the same column pattern as vwVod
        ' plus aGteCanc.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 7, 1) <> "1" Then
                ' AvtSpl is created here without a DROP. If it already exists, the CREATE fails
                ' and the step still goes on to create vwSpl, which decides its flag.
                strVersion = "CREATE TABLE AvtSpl (" _
                    & "AvtSpl_Plu char(5), " _
                    & "AvtSpl_Hor char(4), " _
                    & "AvtSpl_Fec datetime, " _
                    & "AvtSpl_Pos char(2), " _
                    & "AvtSpl_Cta char(6), " _
                    & "AvtSpl_Not char(1), " _
                    & "AvtSpl_Qty char(1), " _
                    & "AvtSpl_Vod char(1), " _
                    & "AvtSpl_Noc char(12), " _
                    & "AvtSpl_Can decimal (18,4), " _
                    & "AvtSpl_Imp decimal (18,4), " _
                    & "AvtSpl_Des decimal (18,4), " _
                    & "AvtSpl_Mea char(4), " _
                    & "AvtSpl_Meo char(4), " _
                    & "AvtSpl_Loc char(1), " _
                    & "AvtSpl_Ger char(4), " _
                    & "AvtSpl_Pro decimal (18,4), " _
                    & "AvtSpl_Rcd char(5), " _
                    & "AvtSpl_Ptr char(5), " _
                    & "AvtSpl_Nol char(24), " _
                    & "AvtSpl_Cancel char(4), " _
                    & "AvtSpl_Spl char(1))"
                Actualiza_BDAvt()
                ' vwSpl is created without a DROP. If it already exists, this last CREATE fails
                ' and position 7 stays unset.
                strVersion = "CREATE VIEW vwSpl AS SELECT " _
                    & "AvtSpl_Plu AS aPlu, " _
                    & "SUBSTRING(AvtSpl_Plu, 1, 1) AS aSup, " _
                    & "SUBSTRING(AvtSpl_Plu, 1, 2) AS aCat, " _
                    & "SUBSTRING(AvtSpl_Plu, 1, 3) AS aSub, " _
                    & "AvtSpl_Hor AS aHor, " _
                    & "AvtSpl_Fec AS aFec, " _
                    & "AvtSpl_Pos AS aPos, " _
                    & "AvtSpl_Cta AS aCta, " _
                    & "AvtSpl_Not AS aNot, " _
                    & "AvtSpl_Qty AS aQty, " _
                    & "AvtSpl_Vod AS aVod, " _
                    & "AvtSpl_Noc AS aNoc, " _
                    & "AvtSpl_Can AS aCan, " _
                    & "AvtSpl_Imp AS aImp, " _
                    & "AvtSpl_Des AS aDes, " _
                    & "AvtSpl_Mea AS aMea, " _
                    & "AvtSpl_Meo AS aMeo, " _
                    & "AvtSpl_Loc AS aLoc, " _
                    & "AvtSpl_Ger AS aGer, " _
                    & "AvtSpl_Pro AS aPro, " _
                    & "'-' AS aNol, " _
                    & "'-' AS aNomMro, " _
                    & "'-' AS aNomGte, " _
                    & "AvtSpl_Rcd AS aRcd, " _
                    & "AvtSpl_Ptr AS aPtr, " _
                    & "AvtSpl_Cancel as aGteCanc, " _
                    & "AvtSpl_Spl as aSpl " _
                    & "FROM AvtSpl"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 7, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 8 recreates vwAudCta with one extra column, aDia, which DAY() gives as the day of
        ' the month, for example 14 for any date on the 14th.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 8, 1) <> "1" Then
                strVersion = "DROP VIEW vwAudCta"
                Actualiza_BDAvt()
                strVersion = "CREATE VIEW vwAudCta AS SELECT " _
                    & "AvtCta.AvtCta_Fol AS aFol, " _
                    & "AvtCta.AvtCta_Cta AS aCta, " _
                    & "AvtCta.AvtCta_Hor AS aHor, " _
                    & "AvtCta.AvtCta_Loc AS aLoc, " _
                    & "AvtCta.AvtCta_Mea AS aMea, " _
                    & "AvtCta.AvtCta_Nma AS aNma, " _
                    & "AvtCta.AvtCta_Cla AS aCla, " _
                    & "AvtCta.AvtCta_Car AS aCar, " _
                    & "AvtCta.AvtCta_Iva AS aIva, " _
                    & "0.0000 AS aPro, " _
                    & "AvtCta.AvtCta_Cob AS aCob, " _
                    & "AvtCta.AvtCta_Cam AS aCam, " _
                    & "0.0000 AS a91, " _
                    & "0.0000 AS a92, " _
                    & "0.0000 AS a93, " _
                    & "0.0000 AS a94, " _
                    & "0.0000 AS a95, " _
                    & "0.0000 AS a96, " _
                    & "0.0000 AS a97, " _
                    & "0.0000 AS a98, " _
                    & "0.0000 AS a99, " _
                    & "0.0000 AS aAbi, " _
                    & "AvtCta.AvtCta_Pos AS aPos, " _
                    & "AvtCta.AvtCta_Per AS aPer, " _
                    & "AvtCta.AvtCta_Caj AS aCaj, " _
                    & "AvtCta.AvtCta_Hco AS aHco, " _
                    & "AvtCta.AvtCta_Cli AS aCli, " _
                    & "'-' AS aNomCli, " _
                    & "AvtEmp.AvtEmp_Nol AS aNol, " _
                    & "AvtEmp.AvtEmp_Noc AS aNoc, " _
                    & "'-' AS aNom, " _
                    & "'-' AS aPosCob, " _
                    & "'-' AS aHorCob, " _
                    & "AvtCta.AvtCta_Reg AS aRcd, " _
                    & "AvtCta.AvtCta_Ptr AS aPtr, " _
                    & "AvtCta.AvtCta_Trf AS aTrf, " _
                    & "AvtCta.AvtCta_Ct2 AS aCt2, " _
                    & "'-' AS aNca, " _
                    & "AvtCta.AvtCta_Not AS aNot, " _
                    & "0.00 AS aTot, " _
                    & "AvtCta.AvtCta_Fec AS aFec, " _
                    & "DAY(AvtCta.AvtCta_Fec) AS aDia " _
                    & "FROM AvtCta " _
                    & "LEFT OUTER JOIN AvtEmp " _
                    & "ON AvtCta.AvtCta_Mea = AvtEmp.AvtEmp_Cve"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 8, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 9 creates AvtOr1 with AvtOr1_Lin as char(126). Step 18 later widens that column to
        ' char(150), so step 18 can succeed only once this table exists.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 9, 1) <> "1" Then
                strVersion = "CREATE TABLE AvtOr1 (" _
                    & "AvtOr1_Rcd char(5) NOT NULL, " _
                    & "AvtOr1_Lin char(126), " _
                    & "PRIMARY KEY (AvtOr1_Rcd))"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 9, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 10 adds three columns. Only the CC3 ALTER decides the flag, so a failed CC1 or CC2
        ' addition does not stop the step from being marked.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 10, 1) <> "1" Then
                strVersion = "ALTER TABLE AvtLoc ADD AvtLoc_CC1 char(100)"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtLoc ADD AvtLoc_CC2 char(100)"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtLoc ADD AvtLoc_CC3 char(100)"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 10, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 11 creates AvtMoc and vwMoc, adds AvtVod_Moc, redefines vwVod with a join to
        ' AvtMoc, and then fills AvtMoc with its nine rows.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 11, 1) <> "1" Then
                strVersion = "CREATE TABLE AvtMoc (" _
                    & "AvtMoc_Cve char(1) NOT NULL, AvtMoc_Des char(30), " _
                    & "PRIMARY KEY (AvtMoc_Cve))"
                Actualiza_BDAvt()
                strVersion = "CREATE VIEW vwMoc AS " _
                    & "SELECT AvtMoc_Cve AS aCve, AvtMoc_Des AS aDes " _
                    & "FROM AvtMoc"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtVod ADD AvtVod_Moc char(1)"
                Actualiza_BDAvt()
                strVersion = "DROP VIEW vwVod"
                Actualiza_BDAvt()
                ' Replaces step 6's vwVod. It reads AvtVod_Spl from step 6 and AvtVod_Moc from
                ' just above, and joins AvtMoc from the start of this step. The LEFT OUTER JOIN
                ' keeps every AvtVod row, with aDesMoc NULL where the code has no matching AvtMoc
                ' row.
                strVersion = "CREATE VIEW vwVod AS SELECT " _
                    & "AvtVod.AvtVod_Plu AS aPlu, " _
                    & "SUBSTRING(AvtVod.AvtVod_Plu, 1, 1) AS aSup, " _
                    & "SUBSTRING(AvtVod.AvtVod_Plu, 1, 2) AS aCat, " _
                    & "SUBSTRING(AvtVod.AvtVod_Plu, 1, 3) AS aSub, " _
                    & "AvtVod.AvtVod_Hor AS aHor, " _
                    & "AvtVod.AvtVod_Fec AS aFec, " _
                    & "AvtVod.AvtVod_Pos AS aPos, " _
                    & "AvtVod.AvtVod_Cta AS aCta, " _
                    & "AvtVod.AvtVod_Not AS aNot, " _
                    & "AvtVod.AvtVod_Qty AS aQty, " _
                    & "AvtVod.AvtVod_Vod AS aVod, " _
                    & "AvtVod.AvtVod_Nol AS aNola, " _
                    & "AvtVod.AvtVod_Noc AS aNoc, " _
                    & "AvtVod.AvtVod_Can AS aCan, " _
                    & "AvtVod.AvtVod_Imp AS aImp, " _
                    & "AvtVod.AvtVod_Des AS aDes, " _
                    & "AvtVod.AvtVod_Mea AS aMea, " _
                    & "AvtVod.AVtVod_Meo AS aMeo, " _
                    & "AvtVod.AvtVod_Loc AS aLoc, " _
                    & "AvtVod.AvtVod_Ger AS aGer, " _
                    & "AvtVod.AvtVod_Pro AS aPro, " _
                    & "'-' AS aNol, " _
                    & "'-' AS aNomMro, " _
                    & "'-' AS aNomGte, " _
                    & "AvtVod.AvtVod_Rcd AS aRcd, " _
                    & "AvtVod.AvtVod_Ptr AS aPtr, " _
                    & "AvtVod.AvtVod_Spl AS aSpl, " _
                    & "AvtVod.AvtVod_Moc AS aMoc, " _
                    & "AvtMoc.AvtMoc_Des AS aDesMoc " _
                    & "FROM  AvtVod " _
                    & "LEFT OUTER JOIN AvtMoc " _
                    & "ON AvtVod.AvtVod_Moc = AvtMoc.AvtMoc_Cve"
                Actualiza_BDAvt()
                ' Alta_Motivos never touches bolError, so position 11 still reflects the CREATE of
                ' vwVod, and failed inserts do not stop the step. Its Open call sits outside any
                ' Try, so a connection failure there raises out of Verifica_Version and AutVerAvt.
                Alta_Motivos()
                If bolError = False Then Mid(strVector, 11, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " _
                    & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 12 adds AvtAn9_Cua and rebuilds vwAn9 so that it exposes the column as aCua.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 12, 1) <> "1" Then
                strVersion = "ALTER TABLE AvtAn9 ADD AvtAn9_Cua char(5)"
                Actualiza_BDAvt()
                strVersion = "DROP VIEW vwAn9"
                Actualiza_BDAvt()
                strVersion = "CREATE VIEW vwAn9 AS SELECT " _
                    & "AvtAn9_Cta AS aCta, " _
                    & "AvtAn9_Hor AS aHor, " _
                    & "AvtAn9_Plu AS aPlu, " _
                    & "AvtAn9_Noc AS aNoc, " _
                    & "AvtAn9_Imp AS aImp, " _
                    & "AvtAn9_Mea AS aMea, " _
                    & "AvtAn9_Meo AS aMeo, " _
                    & "AvtAn9_Ptr AS aPtr, " _
                    & "AvtAn9_Rcd AS aRcd, " _
                    & "AvtAn9_Loc AS aLoc, " _
                    & "AvtAn9_Cua AS aCua " _
                    & "FROM AvtAn9"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 12, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " _
                    & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 13 creates AvtCms and then two views over it. Both views need the table, and
        ' vwCms2, created last, decides the flag.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 13, 1) <> "1" Then
                strVersion = "CREATE TABLE AvtCms (" _
                    & "AvtCms_Plu1 char(5), " _
                    & "AvtCms_Nom1c char(12), " _
                    & "AvtCms_Nom1l char(24), " _
                    & "AvtCms_Plu2 char(5), " _
                    & "AvtCms_Nom2c char(12), " _
                    & "AvtCms_Nom2l char(24), " _
                    & "AvtCms_Can decimal (18,2), " _
                    & "AvtCms_Pre decimal (18,2), " _
                    & "AvtCms_Cms decimal (18,2), " _
                    & "AvtCms_Cta char(6), " _
                    & "AvtCms_Pos char(2), " _
                    & "AvtCms_Fec datetime, " _
                    & "AvtCms_Hor char(4), " _
                    & "AvtCms_Not char(1))"
                Actualiza_BDAvt()
                strVersion = "CREATE VIEW vwCms AS " _
                    & "SELECT " _
                    & "AvtCms_Plu1 AS aPlu1, " _
                    & "AvtCms_Nom1c AS aNom1c, " _
                    & "AvtCms_Nom1l AS aNom1l, " _
                    & "AvtCms_Plu2 AS aPlu2, " _
                    & "AvtCms_Nom2c AS aNom2c, " _
                    & "AvtCms_Nom2l AS aNom2l, " _
                    & "AvtCms_Can AS aCan, " _
                    & "AvtCms_Pre AS aPre, " _
                    & "AvtCms_Cms AS aCms, " _
                    & "AvtCms_Cta AS aCta, " _
                    & "AvtCms_Pos AS aPos, " _
                    & "AvtCms_Fec AS aFec, " _
                    & "AvtCms_Hor AS aHor, " _
                    & "AvtCms_Not AS aNot " _
                    & "FROM AvtCms"
                Actualiza_BDAvt()
                ' One row per PLU2 and its two names, with summed quantity, price and amount. For
                ' example, two rows with the same Plu2 and names and Can 1 and 2 give aCan 3.
                strVersion = "CREATE VIEW vwCms2 AS " _
                    & "SELECT " _
                    & "AvtCms_Plu2 AS aPlu2, " _
                    & "AvtCms_Nom2c AS aNom2c, " _
                    & "AvtCms_Nom2l AS aNom2l, " _
                    & "SUM(AvtCms_Can) AS aCan, " _
                    & "SUM(AvtCms_Pre) AS aPre, " _
                    & "SUM(AvtCms_Cms) AS aCms " _
                    & "FROM AvtCms " _
                    & "GROUP BY AvtCms_Plu2, AvtCms_Nom2c, AvtCms_Nom2l"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 13, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " _
                    & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 14 creates AvtCmsMro and two views over it, following the same pattern as step 13
        ' with an added Bon column.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 14, 1) <> "1" Then
                ' AvtCmsMro_Con is an IDENTITY column, so SQL Server numbers the rows itself, and
                ' inserts must leave that column out through a column list.
                strVersion = "CREATE TABLE AvtCmsMro (" _
                    & "AvtCmsMro_Con int PRIMARY KEY IDENTITY, " _
                    & "AvtCmsMro_Plu1 char(5), " _
                    & "AvtCmsMro_Nom1c char(12), " _
                    & "AvtCmsMro_Nom1l char(24), " _
                    & "AvtCmsMro_Plu2 char(4), " _
                    & "AvtCmsMro_Nom2c char(12), " _
                    & "AvtCmsMro_Nom2l char(24), " _
                    & "AvtCmsMro_Can decimal (18,2), " _
                    & "AvtCmsMro_Pre decimal (18,2), " _
                    & "AvtCmsMro_Cms decimal (18,2), " _
                    & "AvtCmsMro_Cta char(6), " _
                    & "AvtCmsMro_Pos char(2), " _
                    & "AvtCmsMro_Fec datetime, " _
                    & "AvtCmsMro_Hor char(4), " _
                    & "AvtCmsMro_Not char(1), " _
                    & "AvtCmsMro_Bon decimal (18,2), " _
                    & "AvtCmsMro_Ptr char(5))"
                Actualiza_BDAvt()
                strVersion = "CREATE VIEW vwCmsMro AS " _
                    & "SELECT " _
                    & "AvtCmsMro_Con AS aCon," _
                    & "AvtCmsMro_Plu1 AS aPlu1, " _
                    & "AvtCmsMro_Nom1c AS aNom1c, " _
                    & "AvtCmsMro_Nom1l AS aNom1l, " _
                    & "AvtCmsMro_Plu2 AS aPlu2, " _
                    & "AvtCmsMro_Nom2c AS aNom2c, " _
                    & "AvtCmsMro_Nom2l AS aNom2l, " _
                    & "AvtCmsMro_Can AS aCan, " _
                    & "AvtCmsMro_Pre AS aPre, " _
                    & "AvtCmsMro_Cms AS aCmsMro, " _
                    & "AvtCmsMro_Cta AS aCta, " _
                    & "AvtCmsMro_Pos AS aPos, " _
                    & "AvtCmsMro_Fec AS aFec, " _
                    & "AvtCmsMro_Hor AS aHor, " _
                    & "AvtCmsMro_Not AS aNot, " _
                    & "AvtCmsMro_Bon AS aBon, " _
                    & "AvtCmsMro_Ptr AS aPtr " _
                    & "FROM AvtCmsMro"
                Actualiza_BDAvt()
                ' Groups by PLU2 and its names, summing quantity, price, amount and Bon. vwCmsMro2
                ' is the last statement, so its CREATE decides position 14.
                strVersion = "CREATE VIEW vwCmsMro2 AS " _
                    & "SELECT " _
                    & "AvtCmsMro_Plu2 AS aPlu2, " _
                    & "AvtCmsMro_Nom2c AS aNom2c, " _
                    & "AvtCmsMro_Nom2l AS aNom2l, " _
                    & "SUM(AvtCmsMro_Can) AS aCan, " _
                    & "SUM(AvtCmsMro_Pre) AS aPre, " _
                    & "SUM(AvtCmsMro_Cms) AS aCmsMro, " _
                    & "SUM(AvtCmsMro_Bon) AS aBon " _
                    & "FROM AvtCmsMro " _
                    & "GROUP BY AvtCmsMro_Plu2, AvtCmsMro_Nom2c, AvtCmsMro_Nom2l"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 14, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " _
                    & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 15 leaves vwAudCta in its final form: step 8's columns plus the constants aTie and
        ' aHorIni.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 15, 1) <> "1" Then
                strVersion = "DROP VIEW vwAudCta"
                Actualiza_BDAvt()
                strVersion = "CREATE VIEW vwAudCta AS SELECT " _
                    & "AvtCta.AvtCta_Fol AS aFol, " _
                    & "AvtCta.AvtCta_Cta AS aCta, " _
                    & "AvtCta.AvtCta_Hor AS aHor, " _
                    & "AvtCta.AvtCta_Loc AS aLoc, " _
                    & "AvtCta.AvtCta_Mea AS aMea, " _
                    & "AvtCta.AvtCta_Nma AS aNma, " _
                    & "AvtCta.AvtCta_Cla AS aCla, " _
                    & "AvtCta.AvtCta_Car AS aCar, " _
                    & "AvtCta.AvtCta_Iva AS aIva, " _
                    & "0.0000 AS aPro, " _
                    & "AvtCta.AvtCta_Cob AS aCob, " _
                    & "AvtCta.AvtCta_Cam AS aCam, " _
                    & "0.0000 AS a91, " _
                    & "0.0000 AS a92, " _
                    & "0.0000 AS a93, " _
                    & "0.0000 AS a94, " _
                    & "0.0000 AS a95, " _
                    & "0.0000 AS a96, " _
                    & "0.0000 AS a97, " _
                    & "0.0000 AS a98, " _
                    & "0.0000 AS a99, " _
                    & "0.0000 AS aAbi, " _
                    & "AvtCta.AvtCta_Pos AS aPos, " _
                    & "AvtCta.AvtCta_Per AS aPer, " _
                    & "AvtCta.AvtCta_Caj AS aCaj, " _
                    & "AvtCta.AvtCta_Hco AS aHco, " _
                    & "AvtCta.AvtCta_Cli AS aCli, " _
                    & "'-' AS aNomCli, " _
                    & "AvtEmp.AvtEmp_Nol AS aNol, " _
                    & "AvtEmp.AvtEmp_Noc AS aNoc, " _
                    & "'-' AS aNom, " _
                    & "'-' AS aPosCob, " _
                    & "'-' AS aHorCob, " _
                    & "AvtCta.AvtCta_Reg AS aRcd, " _
                    & "AvtCta.AvtCta_Ptr AS aPtr, " _
                    & "AvtCta.AvtCta_Trf AS aTrf, " _
                    & "AvtCta.AvtCta_Ct2 AS aCt2, " _
                    & "'-' AS aNca, " _
                    & "AvtCta.AvtCta_Not AS aNot, " _
                    & "0.00 AS aTot, " _
                    & "AvtCta.AvtCta_Fec AS aFec, " _
                    & "DAY(AvtCta.AvtCta_Fec) AS aDia, " _
                    & "'-' AS aTie, " _
                    & "'-' AS aHorIni " _
                    & "FROM  AvtCta " _
                    & "LEFT OUTER JOIN AvtEmp " _
                    & "ON AvtCta.AvtCta_Mea = AvtEmp.AvtEmp_Cve"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 15, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 16 creates AvtPos with vwPos and AvtLocPos with vwLocPos, none of them with a
        ' primary key. Step 21 joins AvtLocPos, so it can succeed only after this step has created
        ' that table.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 16, 1) <> "1" Then
                strVersion = "CREATE TABLE AvtPos (" _
                    & "AvtPos_Cve char(2), " _
                    & "AvtPos_Des char(80), " _
                    & "AvtPos_Loc char(1), " _
                    & "AvtPos_LocDes char(80))"
                Actualiza_BDAvt()
                strVersion = "CREATE VIEW vwPos AS SELECT " _
                    & "AvtPos_Cve AS aCve, " _
                    & "AvtPos_Des AS aDes, " _
                    & "AvtPos_Loc AS aLoc, " _
                    & "AvtPos_LocDes AS aLocDes " _
                    & "FROM AvtPos"
                Actualiza_BDAvt()
                strVersion = "CREATE TABLE AvtLocPos (" _
                    & "AvtLocPos_Cve char(1), " _
                    & "AvtLocPos_Des char(80))"
                Actualiza_BDAvt()
                strVersion = "CREATE VIEW vwLocPos AS SELECT " _
                    & "AvtLocPos_Cve AS aCve, " _
                    & "AvtLocPos_Des AS aDes " _
                    & "FROM AvtLocPos"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 16, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 17 widens four AvtCli columns to char(80). Only the last ALTER, on AvtCli_Ciu,
        ' decides the flag.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 17, 1) <> "1" Then
                strVersion = "ALTER TABLE AvtCli ALTER COLUMN AvtCli_Nol char(80)"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtCli ALTER COLUMN AvtCli_Dom char(80)"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtCli ALTER COLUMN AvtCli_Col char(80)"
                Actualiza_BDAvt()
                strVersion = "ALTER TABLE AvtCli ALTER COLUMN AvtCli_Ciu char(80)"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 17, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 18 widens AvtOr1_Lin from step 9's char(126) to char(150). It fails while AvtOr1
        ' does not exist.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 18, 1) <> "1" Then
                strVersion = "ALTER TABLE AvtOr1 ALTER COLUMN AvtOr1_Lin char(150)"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 18, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 19 adds a single AvtPrm_Sku column.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 19, 1) <> "1" Then
                strVersion = "ALTER TABLE AvtPrm ADD AvtPrm_Sku char(40)"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 19, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 20 creates AvtSa0 and vwSalidas. In the view, the '-' and 0.00 columns are
        ' constants placed next to the stored ones.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 20, 1) <> "1" Then
                strVersion = "CREATE TABLE AvtSa0 (" _
                    & "AvtSa0_Cta char(6), " _
                    & "AvtSa0_Hor char(4), " _
                    & "AvtSa0_Plu char(5), " _
                    & "AvtSa0_Noc char(12), " _
                    & "AvtSa0_Imp decimal (18,2), " _
                    & "AvtSa0_Mea char(4), " _
                    & "AvtSa0_Meo char(4), " _
                    & "AvtSa0_Ptr char(5), " _
                    & "AvtSa0_Rcd char(5), " _
                    & "AvtSa0_Loc char(1))"
                Actualiza_BDAvt()
                strVersion = "CREATE VIEW vwSalidas AS " _
                    & "SELECT " _
                    & "AvtSa0_Cta AS aCta, " _
                    & "AvtSa0_Hor AS aHor, " _
                    & "AvtSa0_Plu AS aPlu, " _
                    & "AvtSa0_Noc AS aNoc, " _
                    & "'-' AS aDe1, " _
                    & "'-' AS aDe2, " _
                    & "'-' AS aDe3, " _
                    & "'-' AS aDe4, " _
                    & "AvtSa0_Imp AS aImp, " _
                    & "0.00 AS a91, " _
                    & "0.00 AS a92, " _
                    & "0.00 AS aTot, " _
                    & "AvtSa0_Mea AS aMea, " _
                    & "AvtSa0_Meo AS aMeo, " _
                    & "AvtSa0_Ptr AS aPtr, " _
                    & "AvtSa0_Rcd AS aRcd, " _
                    & "AvtSa0_Loc AS aLoc " _
                    & "FROM AvtSa0"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 20, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If

        ' Step 21 creates two stacked views of sales totals. The second reads the first, so the
        ' order of the two CREATEs matters.
        Leer_TablaVersion()
        If bolError = False Then
            If Mid(strVector, 21, 1) <> "1" Then
                ' SQL Server rejects ORDER BY in a view unless TOP is present, so TOP (100)
                ' PERCENT lets the ORDER BY through. The INNER JOIN drops rows whose AvtPlu_Loc
                ' has no AvtLocPos entry, and HAVING drops groups whose PLU starts with "9". For
                ' example, PLU "91234" is excluded, while "31234" is kept under aSup "3".
                strVersion = "CREATE VIEW vwVtaTotLoc AS " _
                    & "SELECT TOP (100) PERCENT AvtPlu.AvtPlu_Loc AS aLoc, " _
                    & "AvtLocPos.AvtLocPos_Des AS aNom, " _
                    & "SUM(AvtPlu.AvtPlu_Can) AS aCan, " _
                    & "SUM(AvtPlu.AvtPlu_Imp) AS aImp, " _
                    & "0.0000 AS aAju, " _
                    & "0.0000 AS aTot, " _
                    & "0.0000 AS aPor, " _
                    & "0.0000 AS aPaj, " _
                    & "'-' AS aNoc, " _
                    & "SUBSTRING(AvtPlu.AvtPlu_Plu, 1, 1) AS aSup " _
                    & "FROM   AvtPlu INNER JOIN AvtLocPos ON AvtPlu.AvtPlu_Loc = AvtLocPos.AvtLocPos_Cve " _
                    & "GROUP BY AvtPlu.AvtPlu_Loc, AvtLocPos.AvtLocPos_Des, SUBSTRING(AvtPlu.AvtPlu_Plu, 1, 1) " _
                    & "HAVING SUBSTRING(AvtPlu.AvtPlu_Plu, 1, 1) <> " & PreparaStr("9") & " " _
                    & "ORDER BY aLoc"
                Actualiza_BDAvt()
                ' Collapses vwVtaTotLoc's per-aSup rows into one row per aLoc and aNom. For
                ' example, rows for loc "1" with aCan 4 and 6 become a single row with aCan 10.
                strVersion = "CREATE VIEW vwVtaLoc AS " _
                    & "SELECT " _
                    & "aLoc, " _
                    & "aNom, " _
                    & "SUM(aCan) AS aCan, " _
                    & "SUM(aImp) AS aImp, " _
                    & "SUM(aAju) AS aAju, " _
                    & "SUM(aTot) AS aTot, " _
                    & "0.00 AS aPorLoc, " _
                    & "0 AS aCli, " _
                    & "0.00 AS aPrmCli, " _
                    & "0.00 AS aPorCli, " _
                    & "0 AS aCta, " _
                    & "0.00 AS aPrmCta, " _
                    & "0.00 AS aPorCta " _
                    & "FROM vwVtaTotLoc " _
                    & "GROUP BY aLoc, aNom"
                Actualiza_BDAvt()
                If bolError = False Then Mid(strVector, 21, 1) = "1"
                strVersion = "UPDATE AvtVersion SET AvtVersion_Vector = " & PreparaStr(strVector)
                Actualiza_BDAvt()
            End If
        End If
        ' Counts the vector as it stands in memory after step 21: the last read plus step 21's own
        ' in-memory flag, whether or not the write-back of that flag succeeded.
        Validar_Version()
    End Sub

    ''' <summary>
    ''' Counts the "1" characters in positions 1 to 100. Mid returns an empty string past the end,
    ''' so a shorter vector needs no length check. Exactly 21 clears bolError, and any other count
    ''' sets it, including a count above 21. For example, twenty "1"s give 20 and the result "True".
    ''' </summary>
    Private Sub Validar_Version()
        intVer = 0
        For intA As Integer = 1 To 100
            If Mid(strVector, intA, 1) = "1" Then
                intVer = intVer + 1
            End If
        Next
        If intVer <> 21 Then
            bolError = True
        Else
            bolError = False
        End If
    End Sub

    ''' <summary>
    ''' Reads the vector from the first column of the first AvtVersion row. bolError becomes False
    ''' only when a row was read. An empty table sets it to True. Any exception, such as a failed
    ''' Open or a first column that cannot be read as a string, also sets True and leaves strVector
    ''' with its previous value.
    ''' </summary>
    Private Sub Leer_TablaVersion()
        Try
            cnnBDAvt.ConnectionString = modstrcnnBDAvt
            cnnBDAvt.Open()
            strVersion = "SELECT * FROM AvtVersion"
            cmdVersion = New SqlCommand(strVersion, cnnBDAvt)
            darVersion = cmdVersion.ExecuteReader()
            If darVersion.HasRows Then
                If darVersion.Read() Then
                    bolError = False
                    ' GetString(0) relies on the vector being the first column that SELECT *
                    ' returns from AvtVersion. Trim removes surrounding spaces from the char
                    ' value.
                    strVector = darVersion.GetString(0).Trim
                    ' Exit Sub inside Try still runs the Finally block, so the connection is
                    ' closed and disposed on this path too.
                    Exit Sub
                End If
            Else
                bolError = True
            End If
        Catch ex As Exception
            bolError = True
        Finally
            cmdVersion.Dispose()
            cnnBDAvt.Close()
            cnnBDAvt.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs strVersion as a non-query on a freshly opened connection. Any exception, such as
    ''' dropping a missing view, creating an existing object or adding an existing column, only sets
    ''' bolError. The error is not reported any further, and the caller sees only the flag.
    ''' </summary>
    Private Sub Actualiza_BDAvt()
        Try
            cnnBDAvt.ConnectionString = modstrcnnBDAvt
            cnnBDAvt.Open()
            cmdVersion = New SqlCommand(strVersion, cnnBDAvt)
            dapVersion.InsertCommand = New SqlCommand(strVersion, cnnBDAvt)
            cmdVersion.ExecuteNonQuery()
            ' Because this reset happens on every success, an earlier failed statement in the same
            ' step does not survive, and only the step's last statement decides its flag.
            bolError = False
            Exit Sub
        Catch ex As Exception
            bolError = True
        Finally
            ' These run on both success and failure, so every statement gets its own open and
            ' close of cnnBDAvt.
            dapVersion.Dispose()
            cmdVersion.Dispose()
            cnnBDAvt.Close()
            cnnBDAvt.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts nine AvtMoc rows with keys "1" to "9". On a rerun, the AvtMoc_Cve primary key
    ''' rejects the duplicates, and Actualiza_datosMoc discards those errors, so existing rows are
    ''' kept and nothing is raised.
    ''' </summary>
    Private Sub Alta_Motivos()
        cnnBDAvtMoc.ConnectionString = modstrcnnBDAvt
        cnnBDAvtMoc.Open()
        ' Select Case maps each number to its description. intA.ToString gives the one-character
        ' key that fits AvtMoc_Cve char(1).
        For intA As Integer = 1 To 9
            Select Case intA
                Case 1
                    strDes = "COMIDA FRIA"
                Case 2
                    strDes = "MAL SERVICIO"
                Case 3
                    strDes = "QUEMADO"
                Case 4
                    strDes = "CRUDO"
                Case 5
                    strDes = "TIEMPO DE ESPERA"
                Case 6
                    strDes = "ERROR DE MESERO"
                Case 7
                    strDes = "CUENTA EQUIVOCADA"
                Case 8
                    strDes = "CAMBIO DE MESA"
                Case 9
                    strDes = "NO GUSTO"
            End Select
            Try
                ' For example, intA 2 produces INSERT INTO AvtMoc VALUES ('2','MAL SERVICIO').
                ' With no column list, the values must match the table's column order, Cve then
                ' Des.
                strDatos = "INSERT INTO AvtMoc VALUES (" _
                    & PreparaStr(intA.ToString) & "," _
                    & PreparaStr(strDes) & ")"
                ' The statement that actually runs is built again from strDatos inside
                ' Actualiza_datosMoc.
                dapDatos.InsertCommand = New SqlCommand(strDatos, cnnBDAvtMoc)
                Actualiza_datosMoc()
            Catch ex As Exception
            Finally
                ' Finally runs on every pass, so Beep sounds once per row, nine times in all.
                dapCdx.Dispose()
                Beep()
            End Try
        Next
        ' Closed only after the loop, because all nine inserts share this one open connection.
        cnnBDAvtMoc.Close()
        cnnBDAvtMoc.Dispose()
    End Sub

    ''' <summary>
    ''' Executes strDatos on cnnBDAvtMoc, which the caller must already have opened. The empty Catch
    ''' discards any failure, so the caller cannot tell whether the insert happened.
    ''' </summary>
    Private Sub Actualiza_datosMoc()
        Try
            cmdDatos = New SqlCommand(strDatos, cnnBDAvtMoc)
            cmdDatos.ExecuteNonQuery()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Interactive loop. It asks for a folio through InputBox, builds a code string from "000", the
    ''' folio and "100914", and computes a number from four digits of the folio. The loop condition
    ''' is tested before each prompt, so entering 999999 still runs the body once before the loop
    ''' ends. The starting value "007895" only lets the first pass begin, since InputBox replaces it
    ''' right away.
    ''' </summary>
    Private Sub Calcular_CodBarra()
        Dim str1 As String = "000"
        Dim strFolio As String = "007895"
        Dim str3 As String = "100914"
        Dim intD1 As Integer
        Dim strSuma As String
        Dim intD2 As Integer
        Dim intD3 As Integer
        Dim intD4 As Integer
        Dim strD1 As String
        Dim strD2 As String
        Dim strD3 As String
        Dim strD4 As String
        Dim strCodBarra As String
        Dim strDig As String = ""
        While strFolio <> "999999"
            strFolio = InputBox("Folio")
            strCodBarra = str1 & strFolio & str3
            ' Digits are taken from positions 6, 5, 4 and 3, the last four characters of a
            ' six-character folio read right to left. A shorter folio, or a cancelled prompt,
            ' leaves an empty string, and CInt then raises an exception.
            strD1 = Mid(strFolio, 6, 1)
            strD2 = Mid(strFolio, 5, 1)
            strD3 = Mid(strFolio, 4, 1)
            strD4 = Mid(strFolio, 3, 1)
            intD1 = CInt(strD1)
            intD2 = CInt(strD2)
            intD3 = CInt(strD3)
            intD4 = CInt(strD4)

            ' Multiplication binds first, so the last two groups are multiplied together and the
            ' first two are added to that product. Example with folio "007895": d1=5, d2=9, d3=8,
            ' d4=7 gives 11 + 39 + 69*121 = 8399, stored in the String variable as "8399".
            strSuma = 2 * intD1 + 1 + (4 * intD2 + 3) + (8 * intD3 + 5) * (16 * intD4 + 9)
            strDig = strSuma.Trim
            strCodBarra = strCodBarra = strCodBarra & strDig
        End While
    End Sub
    ''' <summary>
    ''' Turns a value into a SQL literal. A blank or all-space value becomes the unquoted word NULL;
    ''' anything else has each apostrophe doubled, is trimmed and is wrapped in single quotes. For
    ''' example, " it's " becomes 'it''s'. strValor must not be Nothing, because Trim is called on
    ''' it.
    ''' </summary>
    Private Function PreparaStr(ByVal strValor As String) As String
        If strValor.Trim = "" Then
            Return "NULL"
        End If
        ' Doubling each apostrophe keeps it inside the literal instead of closing the quote.
        strValor = Replace(strValor, "'", "''")
        Return ("'" & strValor.Trim & "'")
    End Function

End Class
