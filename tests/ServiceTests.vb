' Runs the web methods of InterfaseEvoSap against the SQL Server stand-in, which stubs/SqlServer/start loads anew.
Public Class ServiceTests
    ''' <summary>
    ''' One service object takes every call of a test, and each call is given its connection string,
    ''' so the tests can pick the pooled or the single-connection one per call.
    ''' </summary>
    Private ReadOnly Service As New InterfaseEvoSap
    Private ReadOnly StSQL As String = "Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433") & ";User ID=sa;Password=sa"
    ' A pool of one connection: a job that leaves its connection open makes the next call time out
    Private ReadOnly OneConnection As String = StSQL & ";Max Pool Size=1;Connect Timeout=2"

    ' The rows of a result, each as its values joined by |
    Private Shared Function Rows(table As DataTable) As String()
        ' String.Join writes DBNull as an empty string, so a log row (101, DBNull, "msg") becomes
        ' "101||msg"; that is why success lines show an empty error code.
        Return table.Rows.Cast(Of DataRow).Select(Function(row) String.Join("|", row.ItemArray)).ToArray()
    End Function

    ' The log lines (period|error code|message) that a job adds
    Private Function Logged(job As Action) As String()
        ' Counting the rows first works because ReadLog sorts by lis_codigo, which puts the job's
        ' new rows after the old ones for Skip to return.
        Dim before = ReadLog().Length
        job()
        Return ReadLog().Skip(before).ToArray()
    End Function

    Private Function ReadLog() As String()
        Dim log As New DataTable
        ' Reads with StSQL, not OneConnection, so taking the log never competes for the one pooled
        ' connection.
        Using adapter As New SqlClient.SqlDataAdapter("select lis_codppl, lis_codigo_error, lis_mensaje_error from gt.lis_log_interfase_sap order by lis_codigo", StSQL)
            adapter.Fill(log)
        End Using
        Return Rows(log)
    End Function

    <Fact>
    Public Sub HelloWorldAnswers()
        Assert.Equal("Hello World", Service.HelloWorld())
    End Sub

    <Fact>
    Public Sub GetEmpresasListsTheCompanies()
        Assert.Equal({"1|Comercial Uno", "2|Industrial Dos"}, Rows(Service.GetEmpresas(StSQL).Tables(0)))
    End Sub

    <Fact>
    Public Sub GetPlanillasListsTheGeneratedAndAuthorizedPeriodsOfTheCompany()
        Assert.Equal({"102|Mensual - 2026-11", "101|Quincenal - 2026-11-Q2"}, Rows(Service.GetPlanillas(StSQL, 1).Tables(0)))
    End Sub

    <Fact>
    Public Sub GetPolizaReturnsTheEntryAndLogs()
        Dim poliza As DataSet = Nothing
        Assert.Equal({"101||Se Obtuvo la Póliza para Consultar"}, Logged(Sub() poliza = Service.GetPoliza(StSQL, 101)))
        Assert.Equal({"PLANILLA|5101|Sueldos|1000|0", "PLANILLA|2101|Sueldos por pagar|0|952", "PLANILLA|2105|IGSS laboral|0|48"}, Rows(poliza.Tables(0)))
        ' A period with no entry gives an empty table rather than an error.
        Assert.Empty(Service.GetPoliza(StSQL, 103).Tables(0).Rows)
    End Sub

    <Fact>
    Public Sub GetChequesReturnsTheChequesAndLogs()
        Dim cheques As DataSet = Nothing
        Assert.Equal({"101||Se Obtuvo el Listado de Cheques a Pagar"}, Logged(Sub() cheques = Service.GetCheques(StSQL, 101)))
        Dim rows = cheques.Tables(0).Rows
        Assert.Equal({"Ana Lopez", "Luis Perez"}, {rows(0)("CardName"), rows(1)("CardName")})
        Assert.Equal({500.0, 452.0}, {rows(0)("SumPaid"), rows(1)("SumPaid")})
        Assert.Equal(#11/30/2026#, rows(0)("DueDate"))
        Assert.Empty(Service.GetCheques(StSQL, 102).Tables(0).Rows)
    End Sub

    <Fact>
    Public Sub GetValidacionCuentasReturnsTheAccountsAndLogs()
        Dim cuentas As DataSet = Nothing
        Assert.Equal({"101||Se ejecutó la validación de Cuentas en SAP"}, Logged(Sub() cuentas = Service.GetValidacionCuentas(StSQL, 101)))
        Assert.Equal({"2101|Sueldos por pagar", "2105|IGSS por pagar", "5101|Sueldos y salarios"}, Rows(cuentas.Tables(0)))
        ' The first call may leave a connection open; with a pool of one and a 2-second timeout,
        ' the next call would then fail instead of returning 3 rows.
        Service.GetValidacionCuentas(OneConnection, 101)
        Assert.Equal(3, Service.GetValidacionCuentas(OneConnection, 101).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub GetValidacionCuentasMSGErrorIsEmptyWhenTheAccountsExist()
        Dim mensaje As String = Nothing
        Assert.Equal({"101||Se ejecutó la validación de Cuentas en SAP - Mensaje Error"}, Logged(Sub() mensaje = Service.GetValidacionCuentasMSGError(StSQL, 101)))
        Assert.Equal("", mensaje)
        Service.GetValidacionCuentasMSGError(OneConnection, 101)
        Assert.Equal("", Service.GetValidacionCuentasMSGError(OneConnection, 101))
    End Sub

    <Fact>
    Public Sub AMissingAccountIsLoggedAndReported()
        Dim cuentas As DataSet = Nothing
        ' Period 102 refers to account 2199, which the account check does not find.
        Dim log = Logged(Sub() cuentas = Service.GetValidacionCuentas(StSQL, 102))
        ' On failure the method returns a DataSet with no tables at all, not an empty table.
        Assert.Empty(cuentas.Tables)
        Assert.Equal("102||Se ejecutó la validación de Cuentas en SAP", log(0))
        ' StartsWith lets the message carry more text after the account list.
        Assert.StartsWith("102|-2146232060|Las cuentas contables 2199 no existen en SAP", log(1))

        Dim mensaje As String = Nothing
        log = Logged(Sub() mensaje = Service.GetValidacionCuentasMSGError(StSQL, 102))
        Assert.StartsWith("Las cuentas contables 2199 no existen en SAP", mensaje)
        ' The second variant logs its own start line first, so the error is again the second new
        ' line.
        Assert.StartsWith("102|-2146232060|Las cuentas contables 2199 no existen en SAP", log(1))
    End Sub

    <Fact>
    Public Sub ContabilizacionRunsToTheLicenceRefusalAndLogsIt()
        Dim estado As String = Nothing
        ' The refusal comes from Company.Connect, which returns -8000 and builds its message from
        ' the LicenseServer value, here "localhost:30000".
        Assert.Equal({"101||Iniciando el proceso de Contabilizacion", "101|-8000|The license server localhost:30000 refused the license"},
                     Logged(Sub() estado = Service.Contabilizacion(StSQL, "localhost", "SBODemo", "6", "sa", "sa", "manager", "manager", "ln_English", "localhost:30000", 101)))
        ' The method returns the connection error text after the prefix "Conexion Fallida - ".
        Assert.Equal("Conexion Fallida - The license server localhost:30000 refused the license", estado)
    End Sub

    <Fact>
    Public Sub TrasladoChequesRunsToTheLicenceRefusalAndLogsIt()
        Dim estado As String = Nothing
        Assert.Equal({"101||Iniciando el proceso de Traslado de Cheques", "101|-8000|The license server localhost:30000 refused the license"},
                     Logged(Sub() estado = Service.TrasladoCheques(StSQL, "localhost", "SBODemo", "6", "sa", "sa", "manager", "manager", "ln_English", "localhost:30000", 101, "BI", "01")))
        Assert.Equal("Conexion Fallida - The license server localhost:30000 refused the license", estado)
    End Sub
End Class
