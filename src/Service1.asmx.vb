Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web

''' <summary>
''' Each data operation below builds its own SqlConnection from the caller-supplied connection
''' string stSQL, opens it, runs its statements and closes it again. No state is shared between
''' calls, so every request must carry stSQL, and the posting operations also need the SAP
''' connection settings. Progress and errors go to gt.lis_log_interfase_sap through INSERT text
''' built by concatenation.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class InterfaseEvoSap
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns a constant and touches neither the database nor SAP, so it can be called to check
    ''' that the service answers.
    ''' </summary>
    <WebMethod()> _
    Public Function HelloWorld() As String
        Return "Hello World"
    End Function


    ''' <summary>
    ''' Writes a start row to the log, then runs gt.SAP_Contabilizacion_Consulta for the payroll
    ''' period codppl and returns the DataSet the adapter fills. A SqlException from the procedure
    ''' is logged and swallowed, so the caller gets whatever dte holds, possibly no tables. An
    ''' exception from the opening log insert is not caught and reaches the SOAP caller.
    ''' </summary>
    <WebMethod()> _
    Public Function GetPoliza(ByVal stSQL As String, ByVal codppl As Long) As DataSet
        Dim Query As String
        Dim dte As New DataSet
        Dim da = New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection(stSQL)
        Dim Empresa As String

        ' The connection must be open before the log insert, because ExecuteNonQuery requires an
        ' open connection and cmd is bound to cnn just below.
        cnn.Open()

        '- Inicio de LOG
        Query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                    "values(" & codppl & ", '" & Now() & "', '', 'Se Obtuvo la Póliza para Consultar')"
        ' The timestamp is Now() turned into text by the server's current culture and placed
        ' inside quotes, so SQL Server must be able to parse that date format. codppl is a Long
        ' and goes in as bare digits.
        cmd.CommandText = Query
        ' cmd is bound to cnn only here; the Catch branch reuses cmd and changes only CommandText,
        ' so this binding has to come first.
        cmd.Connection = cnn
        cmd.ExecuteNonQuery()
        '- Fin de LOG

        Try
            ' codppl is concatenated as digits; for example, 125 gives "execute
            ' gt.SAP_Contabilizacion_Consulta 125".
            Query = "execute gt.SAP_Contabilizacion_Consulta " & codppl
            da.SelectCommand = New SqlClient.SqlCommand(Query, cnn)
            ' Because cnn is already open, Fill leaves it open afterwards. Fill adds one DataTable
            ' per result set, so Tables(0) is the procedure's first result set.
            da.Fill(dte)
            ' Tables(0) must exist, meaning the procedure returns at least one result set. With
            ' zero rows the value is an empty string; otherwise it is the first column of the
            ' first row. The value stays local and is not returned.
            Empresa = If(dte.Tables(0).Rows.Count = 0, "", dte.Tables(0).Rows(0).Item(0).ToString)
        Catch exc As SqlClient.SqlException

            '- Inicio de LOG
            Query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                    " values(" & codppl & ", '" & Now() & "', '" & exc.ErrorCode.ToString & "', '" & Replace(exc.Message, "'", "''") & "')"
            ' cmd still carries cnn from the first log insert. Single quotes in the message are
            ' doubled so the SQL literal stays closed; for example, can't becomes can''t.
            ' exc.ErrorCode is the exception's HRESULT, written as text.
            cmd.CommandText = Query
            cmd.ExecuteNonQuery()
            '- Fin de LOG
            Empresa = ""
        End Try

        ' The connection is closed only on paths that reach this line; an exception from the log
        ' inserts skips it.
        cnn.Close()
        ' After a caught SqlException this may be an empty DataSet, so callers should check
        ' Tables.Count before reading Tables(0).
        Return dte
    End Function


    ''' <summary>
    ''' Same sequence as GetPoliza, with log row, query and error logging, but it runs
    ''' gt.sap_pagos_efectuados_consulta to list the checks to pay for codppl.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCheques(ByVal stSQL As String, ByVal codppl As Long) As DataSet
        Dim dte As New DataSet
        Dim da = New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection(stSQL)
        Dim Empresa As String
        Dim Query As String

        cnn.Open()

        '- Inicio de LOG
        Query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                    "values(" & codppl & ", '" & Now() & "', '', 'Se Obtuvo el Listado de Cheques a Pagar')"
        cmd.CommandText = Query
        cmd.Connection = cnn
        cmd.ExecuteNonQuery()
        '- Fin de LOG

        Try
            ' For example, codppl 125 gives "execute gt.sap_pagos_efectuados_consulta 125".
            Query = "execute gt.sap_pagos_efectuados_consulta " & codppl
            da.SelectCommand = New SqlClient.SqlCommand(Query, cnn)
            da.Fill(dte)
            ' With zero rows the value is "". Tables(0) still has to exist for this line to
            ' succeed.
            Empresa = If(dte.Tables(0).Rows.Count = 0, "", dte.Tables(0).Rows(0).Item(0).ToString)
        Catch exc As SqlClient.SqlException

            '- Inicio de LOG
            Query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                    " values(" & codppl & ", '" & Now() & "', '" & exc.ErrorCode.ToString & "', '" & Replace(exc.Message, "'", "''") & "')"
            ' Only the text changes; cmd keeps the connection set before the Try.
            cmd.CommandText = Query
            cmd.ExecuteNonQuery()
            '- Fin de LOG
            Empresa = ""
        End Try

        cnn.Close()
        Return dte
    End Function


    ''' <summary>
    ''' Returns the rows of eor.cia_companias as columns codigo and descripcion, sorted by code. No
    ''' log row is written. A SqlException leaves dte empty and is not reported to the caller.
    ''' </summary>
    <WebMethod()> _
    Public Function GetEmpresas(ByVal stSQL As String) As DataSet
        Dim dte As New DataSet
        Dim da = New SqlClient.SqlDataAdapter
        Dim cnn As New SqlClient.SqlConnection(stSQL)
        Dim Empresa As String

        cnn.Open()
        Try
            Dim Query As String
            ' The aliases codigo and descripcion are the column names callers receive in
            ' Tables(0).
            Query = "select cia_codigo codigo," & _
                            "        cia_descripcion descripcion " & _
                            " from eor.cia_companias " & _
                            " order by cia_codigo"
            da.SelectCommand = New SqlClient.SqlCommand(Query, cnn)
            da.Fill(dte)
        Catch exc As SqlClient.SqlException
            ' The error is dropped, and the empty DataSet below is the only sign of failure.
            Empresa = ""
        End Try

        ' Close is reached on both the success and the SqlException paths.
        cnn.Close()
        Return dte
    End Function


    ''' <summary>
    ''' Lists payroll periods whose state is Generado or Autorizado for one company, newest period
    ''' code first. Each description joins the type description and the period code with " - "; for
    ''' example, "Mensual" and "P01" give "Mensual - P01". CodCia is an Integer, concatenated as
    ''' digits.
    ''' </summary>
    <WebMethod()> _
    Public Function GetPlanillas(ByVal stSQL As String, ByVal CodCia As Integer) As DataSet
        Dim dte As New DataSet
        Dim da = New SqlClient.SqlDataAdapter
        Dim cnn As New SqlClient.SqlConnection(stSQL)

        cnn.Open()
        Try
            Dim Query As String
            ' The + operator joins strings here, so ppl_codigo_planilla must be a character column
            ' for the concatenation to produce text.
            Query = "select ppl_codigo codigo, " & _
                    "       tpl_descripcion + ' - ' + ppl_codigo_planilla descripcion " & _
                    " from sal.ppl_periodos_planilla join sal.tpl_tipo_planilla on " & _
                    "       ppl_codtpl = tpl_codigo " & _
                    " where ppl_estado in ('Generado', 'Autorizado')   " & _
                    " and tpl_codcia = " & CodCia & _
                    " order by ppl_codigo desc, tpl_descripcion"
            da.SelectCommand = New SqlClient.SqlCommand(Query, cnn)
            da.Fill(dte)
        Catch exc As SqlClient.SqlException
            ' The connection is closed here and again below; closing an already closed
            ' SqlConnection has no effect.
            cnn.Close()
        End Try

        cnn.Close()
        Return dte
    End Function


    ''' <summary>
    ''' Posts the accounting entry of payroll period CodPPL to SAP through SAPbobsCOM. It logs the
    ''' start, connects a Company object with the given settings, and runs gt.sap_contabilizacion.
    ''' It then turns each run of consecutive rows that share tipo_partida into one JournalEntries
    ''' document. The returned string reports the outcome: connection failure, no rows, success, or
    ''' the SDK's last error description.
    ''' </summary>
    <WebMethod()> _
    Public Function Contabilizacion(ByVal stSQL As String, ByVal SAPServer As String, ByVal SAPCompanyDB As String, ByVal SAPDBServerType As String, ByVal SAPDBUserName As String, ByVal SAPDBPassword As String, ByVal SAPUserName As String, ByVal SAPUserPass As String, ByVal SAPLenguage As String, ByVal SAPLicenseServer As String, ByVal CodPPL As Long) As String
        Dim Company1 As SAPbobsCOM.Company
        Dim lRetCode As Integer
        Dim dte As New DataSet
        Dim da = New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection(stSQL)
        Dim ReturnValue As String = ""
        Dim query As String
        Dim PartidaAnt As String
        '---- Constantes del Server de SAP
        Dim oJournalEntry As SAPbobsCOM.JournalEntries
        'usamos CreateObject con el ProgId de la compañia
        Company1 = CreateObject("SAPbobsCOM.Company")

        ' Opened before any SAP work so that the start row is logged even if the SAP connection
        ' later fails.
        cnn.Open()

        '- Inicio de LOG
        query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                    "values(" & CodPPL & ", '" & Now() & "', '', 'Iniciando el proceso de Contabilizacion')"
        cmd.CommandText = query
        cmd.Connection = cnn
        cmd.ExecuteNonQuery()
        '- Fin de LOG

        Company1.Server = SAPServer
        Company1.CompanyDB = SAPCompanyDB
        ' The string is assigned to an enum-typed property through an implicit conversion, so
        ' SAPDBServerType must be numeric text such as the enum's integer value.
        Company1.DbServerType = SAPDBServerType
        Company1.DbUserName = SAPDBUserName
        Company1.DbPassword = SAPDBPassword
        Company1.UserName = SAPUserName
        Company1.Password = SAPUserPass
        ' The language is fixed to English; the SAPLenguage argument is not read anywhere in this
        ' method.
        Company1.language = SAPbobsCOM.BoSuppLangs.ln_English
        Company1.LicenseServer = SAPLicenseServer
        'Conectamos a la compañia
        lRetCode = Company1.Connect()
        ' Connect returns 0 on success. Any other value sends control to the Else branch, which
        ' logs GetLastErrorCode and GetLastErrorDescription.
        If lRetCode = 0 Then ' Si hay exito en conectarse a la base de datos
            ReturnValue = "Conexion Exitosa"

            '- Inicio de LOG
            query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                        " values(" & CodPPL & ", '" & Now() & "', '', 'Conexión con SAP establecida Satisfactoriamente')"
            cmd.CommandText = query
            cmd.ExecuteNonQuery()
            '- Fin de LOG

            oJournalEntry = Company1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oJournalEntries)

            ' CodPPL is concatenated as digits; for example, 125 gives "execute
            ' gt.sap_contabilizacion 125".
            query = "execute gt.sap_contabilizacion " & CodPPL
            da.SelectCommand = New SqlClient.SqlCommand(query, cnn)
            da.Fill(dte)

            ' With no rows, no journal document is created and only the log row and the message
            ' are produced.
            If dte.Tables(0).Rows.Count = 0 Then

                '- Inicio de LOG
                query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                            " values(" & CodPPL & ", '" & Now() & "', '', 'No existe la póliza contable de la planilla seleccionada')"
                cmd.CommandText = query
                cmd.ExecuteNonQuery()
                '- Fin de LOG

                ReturnValue = "No Existen Registroa para Migrar"
            Else
                ' Seeds the grouping key with the first row, so the first group starts without an
                ' Add. ReturnValue is overwritten by both outcomes after the loop.
                PartidaAnt = dte.Tables(0).Rows(0).Item("tipo_partida").ToString
                ReturnValue = PartidaAnt
                ' Rows are grouped only while equal tipo_partida values are adjacent. For example,
                ' with A, A, B, rows 0 and 1 fill one entry, row 2 triggers Add for that entry and
                ' starts B, and the Add after the loop posts B. With A, B, A, three entries are
                ' created.
                For i = 0 To dte.Tables(0).Rows.Count - 1


                    'Si es otra partida agrega una nueva linea
                    If dte.Tables(0).Rows(i).Item("tipo_partida").ToString <> PartidaAnt Then
                        lRetCode = oJournalEntry.Add()
                        ' A failed Add stops the loop. The nonzero lRetCode then skips the final
                        ' Add and leads to the error log branch.
                        If lRetCode <> 0 Then Exit For
                        PartidaAnt = dte.Tables(0).Rows(i).Item("tipo_partida").ToString
                    End If

                    'Ingresa los datos de la cabecera del asiento
                    oJournalEntry.DueDate = dte.Tables(0).Rows(i).Item("DueDate")
                    oJournalEntry.Indicator = dte.Tables(0).Rows(i).Item("Indicator")
                    oJournalEntry.Memo = dte.Tables(0).Rows(i).Item("Memo")

                    oJournalEntry.ProjectCode = dte.Tables(0).Rows(i).Item("ProjectCode")
                    oJournalEntry.Reference = dte.Tables(0).Rows(i).Item("Reference")
                    oJournalEntry.Reference2 = dte.Tables(0).Rows(i).Item("Reference2")
                    oJournalEntry.ReferenceDate = dte.Tables(0).Rows(i).Item("ReferenceDate")
                    oJournalEntry.Series = dte.Tables(0).Rows(i).Item("Series")
                    oJournalEntry.StampTax = dte.Tables(0).Rows(i).Item("StampTax")
                    oJournalEntry.StornoDate = dte.Tables(0).Rows(i).Item("StornoDate")
                    oJournalEntry.TaxDate = dte.Tables(0).Rows(i).Item("TaxDate")
                    oJournalEntry.TransactionCode = dte.Tables(0).Rows(i).Item("TransactionCode")
                    oJournalEntry.UseAutoStorno = dte.Tables(0).Rows(i).Item("UseAutoStorno")
                    oJournalEntry.VatDate = dte.Tables(0).Rows(i).Item("VatDate")

                    ' A non-empty Lines_ShortName is used in place of Lines_AccountCode, so each
                    ' line gets exactly one of the two.
                    If dte.Tables(0).Rows(i).Item("Lines_ShortName") = "" Then
                        oJournalEntry.Lines.AccountCode = dte.Tables(0).Rows(i).Item("Lines_AccountCode")
                    Else
                        oJournalEntry.Lines.ShortName = dte.Tables(0).Rows(i).Item("Lines_ShortName")
                    End If
                    ' Each Item returns an Object that is converted implicitly to the property
                    ' type, so these columns need values convertible to that type; DBNull in them
                    ' raises an exception that is not caught.
                    oJournalEntry.Lines.BaseSum = dte.Tables(0).Rows(i).Item("Lines_BaseSum")
                    oJournalEntry.Lines.ContraAccount = dte.Tables(0).Rows(i).Item("Lines_ContraAccount")
                    oJournalEntry.Lines.CostingCode = dte.Tables(0).Rows(i).Item("Lines_CostingCode")
                    oJournalEntry.Lines.CostingCode2 = dte.Tables(0).Rows(i).Item("Lines_CostingCode2")
                    oJournalEntry.Lines.CostingCode3 = dte.Tables(0).Rows(i).Item("Lines_CostingCode3")
                    oJournalEntry.Lines.CostingCode4 = dte.Tables(0).Rows(i).Item("Lines_CostingCode4")
                    oJournalEntry.Lines.CostingCode5 = dte.Tables(0).Rows(i).Item("Lines_CostingCode5")
                    oJournalEntry.Lines.Credit = dte.Tables(0).Rows(i).Item("Lines_Credit")
                    oJournalEntry.Lines.Debit = dte.Tables(0).Rows(i).Item("Lines_Debit")
                    oJournalEntry.Lines.FCCurrency = dte.Tables(0).Rows(i).Item("Lines_FCCurrency")
                    oJournalEntry.Lines.LineMemo = dte.Tables(0).Rows(i).Item("Lines_LineMemo")
                    oJournalEntry.Lines.ProjectCode = dte.Tables(0).Rows(i).Item("Lines_ProjectCode")
                    oJournalEntry.Lines.Reference1 = dte.Tables(0).Rows(i).Item("Lines_Reference1")
                    oJournalEntry.Lines.Reference2 = dte.Tables(0).Rows(i).Item("Lines_Reference2")
                    oJournalEntry.Lines.SystemBaseAmount = dte.Tables(0).Rows(i).Item("Lines_SystemBaseAmount")
                    oJournalEntry.Lines.TaxDate = dte.Tables(0).Rows(i).Item("Lines_TaxDate")
                    oJournalEntry.Lines.TaxGroup = dte.Tables(0).Rows(i).Item("Lines_TaxGroup")
                    oJournalEntry.Lines.VatDate = dte.Tables(0).Rows(i).Item("Lines_VatDate")
                    oJournalEntry.Lines.VatLine = dte.Tables(0).Rows(i).Item("Lines_VatLine")
                    ' Called after each row's values are set, so the next row writes into a new
                    ' line of the same entry.
                    oJournalEntry.Lines.Add()

                Next
                'Despues el Add ejecuta el consider a las bases de datos
                If lRetCode = 0 Then lRetCode = oJournalEntry.Add()
                If lRetCode = 0 Then
                    ReturnValue = "Poliza Contabilizada con Exito"

                    '- Inicio de LOG
                    query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                                " values(" & CodPPL & ", '" & Now() & "', '', 'PÓLIZA CONTABILIZADA CON ÉXITO')"
                    cmd.CommandText = query
                    cmd.ExecuteNonQuery()
                    '- Fin de LOG

                Else

                    '- Inicio de LOG
                    query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                                " values(" & CodPPL & ", '" & Now() & "', '" & Company1.GetLastErrorCode() & "', '" & Replace(Company1.GetLastErrorDescription, "'", "''") & "')"
                    ' Failure text goes into the log with quotes doubled; the same description,
                    ' unescaped, is appended to the return value.
                    cmd.CommandText = query
                    cmd.ExecuteNonQuery()
                    '- Fin de LOG

                    ReturnValue = "Poliza No se puede crear por - " & Company1.GetLastErrorDescription
                End If
            End If
        Else
            '- Inicio de LOG
            query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                        " values(" & CodPPL & ", '" & Now() & "', '" & Company1.GetLastErrorCode() & "', '" & Replace(Company1.GetLastErrorDescription, "'", "''") & "')"
            ' Reached when Connect failed. No query against SAP or the procedure runs on this
            ' path.
            cmd.CommandText = query
            cmd.ExecuteNonQuery()
            '- Fin de LOG

            ReturnValue = "Conexion Fallida - " & Company1.GetLastErrorDescription
        End If

        ' Only the SQL connection is closed here; the Company object is released when it is no
        ' longer referenced.
        cnn.Close()
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Sends the checks of payroll period CodPPL, filtered by bank and branch, to SAP as outgoing
    ''' vendor payments. Each row of gt.sap_pagos_efectuados becomes one payment with one account
    ''' line and one check, added separately. Failed adds are counted and logged without stopping
    ''' the loop. The rows are marked as paid only when none failed.
    ''' </summary>
    <WebMethod()> _
    Public Function TrasladoCheques(ByVal stSQL As String, ByVal SAPServer As String, ByVal SAPCompanyDB As String, ByVal SAPDBServerType As String, ByVal SAPDBUserName As String, ByVal SAPDBPassword As String, ByVal SAPUserName As String, ByVal SAPUserPass As String, ByVal SAPLenguage As String, ByVal SAPLicenseServer As String, ByVal CodPPL As Long, ByVal Banco As String, ByVal Sucursal As String) As String
        Dim Company1 As SAPbobsCOM.Company
        Dim lRetCode As Integer
        Dim dte As New DataSet
        Dim da = New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection(stSQL)
        Dim ReturnValue As String = ""
        Dim query As String
        Dim Contador As Integer = 0
        '---- Constantes del Server de SAP
        Dim oPayment As SAPbobsCOM.Payments
        'usamos CreateObject con el ProgId de la compañia
        Company1 = CreateObject("SAPbobsCOM.Company")

        cnn.Open()

        '- Inicio de LOG
        query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                    " values(" & CodPPL & ", '" & Now() & "', '', 'Iniciando el proceso de Traslado de Cheques')"
        cmd.CommandText = query
        cmd.Connection = cnn
        cmd.ExecuteNonQuery()
        '- Fin de LOG

        Company1.Server = SAPServer
        Company1.CompanyDB = SAPCompanyDB
        Company1.DbServerType = SAPDBServerType
        Company1.DbUserName = SAPDBUserName
        Company1.DbPassword = SAPDBPassword
        Company1.UserName = SAPUserName
        Company1.Password = SAPUserPass
        Company1.language = SAPbobsCOM.BoSuppLangs.ln_English
        Company1.LicenseServer = SAPLicenseServer
        'Conectamos a la compañia
        lRetCode = Company1.Connect()
        If lRetCode = 0 Then ' Si hay exito en conectarse a la base de datos

            '- Inicio de LOG
            query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                        " values(" & CodPPL & ", '" & Now() & "', '', 'Conexión con SAP establecida Satisfactoriamente')"
            cmd.CommandText = query
            cmd.ExecuteNonQuery()
            '- Fin de LOG

            oPayment = Company1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oVendorPayments)

            ' Banco and Sucursal travel as SQL parameters named in the EXECUTE text, while CodPPL
            ' is concatenated as digits.
            query = "execute gt.sap_pagos_efectuados " & CodPPL & ", @Banco, @Sucursal"
            da.SelectCommand = New SqlClient.SqlCommand(query, cnn)
            da.SelectCommand.Parameters.AddWithValue("@Banco", Banco)
            da.SelectCommand.Parameters.AddWithValue("@Sucursal", Sucursal)
            da.Fill(dte)

            ' No rows leads only to a log entry; no payment is attempted.
            If dte.Tables(0).Rows.Count = 0 Then
                ReturnValue = "No Existen Cheques para Trasladar"

                '- Inicio de LOG
                query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                            " values(" & CodPPL & ", '" & Now() & "', '', 'No existen Cheques para Trasladar a SAP')"
                cmd.CommandText = query
                cmd.ExecuteNonQuery()
                '- Fin de LOG

            Else

                ' The same oPayment object is filled and added once per row, so each iteration
                ' produces its own Add call and return code.
                For i = 0 To dte.Tables(0).Rows.Count - 1

                    ' The column names are read exactly as the procedure returns them, including
                    ' spellings such as AccounttNum and chechksum, so renaming them in the
                    ' procedure breaks this mapping.
                    oPayment.AccountPayments.AccountCode = dte.Tables(0).Rows(i).Item("acctcode")
                    oPayment.AccountPayments.AccountName = dte.Tables(0).Rows(i).Item("AccountName")
                    oPayment.AccountPayments.Decription = dte.Tables(0).Rows(i).Item("Description")
                    oPayment.AccountPayments.SumPaid = dte.Tables(0).Rows(i).Item("SumPaid")
                    ' Adds the account line for this row before the check data is set.
                    oPayment.AccountPayments.Add()

                    oPayment.Checks.CheckAccount = dte.Tables(0).Rows(i).Item("CardCode")
                    oPayment.Checks.AccounttNum = dte.Tables(0).Rows(i).Item("AccounttNum")
                    oPayment.Checks.BankCode = dte.Tables(0).Rows(i).Item("BankCode")
                    oPayment.Checks.CheckSum = dte.Tables(0).Rows(i).Item("chechksum")
                    oPayment.Checks.CountryCode = dte.Tables(0).Rows(i).Item("CountryCode")
                    oPayment.Checks.DueDate = dte.Tables(0).Rows(i).Item("DueDate")

                    oPayment.CardName = dte.Tables(0).Rows(i).Item("CardName")
                    ' CardName is set before Checks.Add but belongs to the payment header, like
                    ' the fields that follow.
                    oPayment.Checks.Add()

                    oPayment.DocType = SAPbobsCOM.BoRcptTypes.rAccount
                    oPayment.DocTypte = SAPbobsCOM.BoRcptTypes.rAccount
                    oPayment.DocCurrency = dte.Tables(0).Rows(i).Item("DocCurrency")
                    oPayment.DocDate = dte.Tables(0).Rows(i).Item("DocDate")
                    oPayment.DocObjectCode = SAPbobsCOM.BoPaymentsObjectType.bopot_OutgoingPayments
                    oPayment.LocalCurrency = dte.Tables(0).Rows(i).Item("LocalCurrency")
                    oPayment.Reference2 = dte.Tables(0).Rows(i).Item("Reference2")
                    oPayment.Series = dte.Tables(0).Rows(i).Item("Series")
                    oPayment.TaxDate = dte.Tables(0).Rows(i).Item("TaxDate")
                    oPayment.JournalRemarks = dte.Tables(0).Rows(i).Item("JournalRemarks")

                    ' Every row calls Add once, so a set of 10 rows makes 10 separate payment
                    ' attempts.
                    lRetCode = oPayment.Add()

                    ' Failures increase Contador and are logged with the error code unquoted, as a
                    ' number, while the loop goes on with the next row.
                    If lRetCode <> 0 Then
                        Contador = Contador + 1
                        '- Inicio de LOG
                        query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                                " values(" & CodPPL & ", '" & Now() & "', " & Company1.GetLastErrorCode() & ", '" & Replace(Company1.GetLastErrorDescription, "'", "''") & "')"
                        cmd.CommandText = query
                        cmd.ExecuteNonQuery()
                        '- Fin de LOG
                    End If

                Next
                ' The mark-as-paid procedure runs only when every row was added. With one or more
                ' failures it is not called for any row, including rows whose payment succeeded.
                If Contador = 0 Then
                    ' This procedure is in the dbo schema, unlike the gt procedures used
                    ' elsewhere, and receives CodPPL as digits.
                    query = "execute dbo.sap_pagos_efectuados_pagados " & CodPPL
                    cmd.CommandText = query
                    cmd.ExecuteNonQuery()

                    '- Inicio de LOG
                    query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                                " values(" & CodPPL & ", '" & Now() & "', '', 'Cheques para Trasladados a SAP Exitosamente')"
                    cmd.CommandText = query
                    cmd.ExecuteNonQuery()
                    '- Fin de LOG

                    ReturnValue = "Cheques Enviados Exitosamente"
                Else
                    '- Inicio de LOG
                    query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                                " values(" & CodPPL & ", '" & Now() & "', '', 'No fue posible Trasladar " & Contador & " Cheques')"
                    ' The log row records how many rows failed; for example, with 3 failures the
                    ' text ends in "Trasladar 3 Cheques".
                    cmd.CommandText = query
                    cmd.ExecuteNonQuery()
                    '- Fin de LOG

                    ReturnValue = "No fue posible Trasladar los Cheques por - " & Company1.GetLastErrorDescription
                End If
            End If
        Else
            '- Inicio de LOG
            query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                        " values(" & CodPPL & ", '" & Now() & "', '" & Company1.GetLastErrorCode() & "', '" & Replace(Company1.GetLastErrorDescription, "'", "''") & "')"
            ' Same connection-failure logging as in Contabilizacion.
            cmd.CommandText = query
            cmd.ExecuteNonQuery()
            '- Fin de LOG

            ReturnValue = "Conexion Fallida - " & Company1.GetLastErrorDescription
        End If

        cnn.Close()
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Logs a row, then runs gt.SAP_rpt_validacion_cuentas_contables for codppl and returns its
    ''' result set. The procedure is executed twice, once by ExecuteNonQuery and once by Fill, so
    ''' any side effect it has happens twice. A SqlException from either call is logged and the
    ''' DataSet is returned as filled so far.
    ''' </summary>
    <WebMethod()> _
    Public Function GetValidacionCuentas(ByVal stSQL As String, ByVal codppl As Long) As DataSet
        Dim Query As String
        Dim dte As New DataSet
        Dim da = New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection(stSQL)

        cnn.Open()

        '- Inicio de LOG
        Query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                    "values(" & codppl & ", '" & Now() & "', '', 'Se ejecutó la validación de Cuentas en SAP')"
        cmd.CommandText = Query
        cmd.Connection = cnn
        cmd.ExecuteNonQuery()
        '- Fin de LOG

        Try
            Query = "execute gt.SAP_rpt_validacion_cuentas_contables " & codppl
            cmd.CommandText = Query
            ' Runs the procedure without reading its rows; an error raised here skips the Fill and
            ' goes straight to the Catch.
            cmd.ExecuteNonQuery()
            da.SelectCommand = New SqlClient.SqlCommand(Query, cnn)
            da.Fill(dte)
        Catch exc As SqlClient.SqlException

            '- Inicio de LOG
            Query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                    " values(" & codppl & ", '" & Now() & "', '" & exc.ErrorCode & "', '" & Replace(exc.Message, "'", "") & "')"
            cmd.CommandText = Query
            cmd.ExecuteNonQuery()
            '- Fin de LOG
        End Try

        cnn.Close()
        Return dte
    End Function

    ''' <summary>
    ''' Reports the account validation as text. It runs gt.SAP_rpt_validacion_cuentas_contables and
    ''' returns "" when no SqlException occurs, or the exception message when the procedure raises
    ''' an error. The message is logged with quotes stripped but returned unchanged.
    ''' </summary>
    <WebMethod()> _
    Public Function GetValidacionCuentasMSGError(ByVal stSQL As String, ByVal codppl As Long) As String
        Dim Query As String
        Dim da = New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection(stSQL)
        Dim Empresa As String

        cnn.Open()

        '- Inicio de LOG
        Query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                    "values(" & codppl & ", '" & Now() & "', '', 'Se ejecutó la validación de Cuentas en SAP - Mensaje Error')"
        cmd.CommandText = Query
        cmd.Connection = cnn
        cmd.ExecuteNonQuery()
        '- Fin de LOG

        Try
            Query = "execute gt.SAP_rpt_validacion_cuentas_contables " & codppl
            cmd.CommandText = Query
            ' Any result rows are discarded; only whether the call raises a SqlException matters.
            cmd.ExecuteNonQuery()
            Empresa = ""
        Catch exc As SqlClient.SqlException

            '- Inicio de LOG
            Query = "insert into gt.lis_log_interfase_sap(lis_codppl, lis_fecha_traslado, lis_codigo_error, lis_mensaje_error) " & _
                    " values(" & codppl & ", '" & Now() & "', '" & exc.ErrorCode & "', '" & Replace(exc.Message, "'", "") & "')"
            cmd.CommandText = Query
            cmd.ExecuteNonQuery()
            '- Fin de LOG
            Empresa = exc.Message
        End Try

        cnn.Close()
        ' An empty string means the validation raised no error.
        Return Empresa
    End Function
End Class
