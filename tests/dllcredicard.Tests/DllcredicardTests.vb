' Runs the tests one at a time, since each one changes the process-wide current directory and the
' DIARIO_DISPOSITIVO variable. Every test gets a new temporary folder from the constructor, calls
' one wrapper method, and checks the single journal line plus the reply. Dispose then undoes both
' settings and removes the folder.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The wrapper's calls, each in a fresh folder with the terminal stand-in's journal there.
''' </summary>
Public Class DllcredicardTests
    Implements IDisposable

    Private ReadOnly anterior As String = Environment.CurrentDirectory
    Private ReadOnly carpeta As String = Path.Combine(Path.GetTempPath(), "dllcredicard-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly credicard As New dllcredicard_.dllcredicard()

    Public Sub New()
        Directory.CreateDirectory(carpeta)
        ' Relative files created during a call land in this test's own folder.
        Environment.CurrentDirectory = carpeta
        Environment.SetEnvironmentVariable("DIARIO_DISPOSITIVO", Path.Combine(carpeta, "dispositivo.log"))
    End Sub

    Private ReadOnly Property Diario As String()
        Get
            ' A missing journal reads as no lines, so Single() fails on the count rather than on a
            ' missing file.
            Return If(File.Exists(Stubs.Dispositivo.RutaDiario), File.ReadAllLines(Stubs.Dispositivo.RutaDiario), New String() {})
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder is released as the working directory before it is deleted below.
        Environment.CurrentDirectory = anterior
        Environment.SetEnvironmentVariable("DIARIO_DISPOSITIVO", Nothing)
        Directory.Delete(carpeta, True)
    End Sub

    ' The sale calls send the amount as given and "P" in place of the tracks, id, code and kind.
    <Theory>
    <InlineData("venta_", "venta")>
    <InlineData("ventac_", "ventac")>
    <InlineData("ventad_", "ventad")>
    <InlineData("ventaa_", "ventaa")>
    <InlineData("ventacr_", "ventacr")>
    Public Sub LasVentasEnvianSoloElMonto(metodo As String, funcion As String)
        ' The six arguments are two tracks, id, code, amount and kind, so 1234 in fifth place is
        ' the amount.
        Dim respuesta As String = CallByName(credicard, metodo, CallType.Method, "pista1", "pista2", "V123", "999", "1234", "D")

        Assert.Equal("dllcredicard: " & funcion & " P,P,P,P,1234,P", Diario.Single())
        Assert.StartsWith("00,APROBADA,", respuesta)
        ' The third comma-separated reply field must name a file that exists.
        Assert.True(File.Exists(respuesta.Split(","c)(2)))
    End Sub

    <Fact>
    Public Sub LaAnulacionEnviaLaReferencia()
        Dim respuesta As String = credicard.anulacion_("pista1", "pista2", "000123")

        Assert.Equal("dllcredicard: anulacion P,P,000123", Diario.Single())
        Assert.StartsWith("00,", respuesta)
    End Sub

    <Theory>
    <InlineData("emiterescr_", "emiterescr")>
    <InlineData("emiteresdb_", "emiteresdb")>
    <InlineData("emiteresam_", "emiteresam")>
    <InlineData("cierre_", "cierre")>
    <InlineData("cierrea_", "cierrea")>
    <InlineData("cierrec_", "cierrec")>
    <InlineData("cierred_", "cierred")>
    <InlineData("ultima_", "ultima")>
    <InlineData("emitecopia_", "emitecopia")>
    Public Sub LosReportesCierresYCopiasDevuelvenLaRespuesta(metodo As String, funcion As String)
        Dim respuesta As String = CallByName(credicard, metodo, CallType.Method)

        Assert.Equal("dllcredicard: " & funcion, Diario.Single())
        Assert.StartsWith("00,", respuesta)
    End Sub

    <Fact>
    Public Sub ConfigNoDevuelveNada()
        ' Nothing comes back, so only the journal line is checked.
        credicard.config_()

        Assert.Equal("dllcredicard: config", Diario.Single())
    End Sub
End Class
