Imports WelmeVo.Common.TAD
Imports Xunit

Public Class ColaAutomaticaTests

    ''' <summary>
    ''' WithEvents lets the Handles clause follow whichever instance is assigned to _Cola in each
    ''' test.
    ''' </summary>
    Private WithEvents _Cola As ColaAutomatica
    Private ReadOnly _Consumidos As New List(Of Object)

    Private Sub Consumido(obj As Object) Handles _Cola.evtElementoConsumidoDeCola
        ' Elements are consumed off the test thread, so the list is locked.
        SyncLock _Consumidos
            _Consumidos.Add(obj)
        End SyncLock
    End Sub

    <Fact>
    Public Sub ConsumeEnOrden()
        _Cola = New ColaAutomatica()
        ' The second argument is the DesactivarMultiThreading flag, and 100 is the element limit.
        ' With one consumer the order of insertion is kept.
        _Cola.SetearConfiguracion("orden", True, 5, 100)
        _Cola.Iniciar()
        For i As Integer = 1 To 5
            _Cola.AgregarElementoACola(i)
        Next
        Dim Limite As Date = Now.AddSeconds(5)
        While _Consumidos.Count < 5 AndAlso Now < Limite
            Threading.Thread.Sleep(10)
        End While
        _Cola.Detener()
        Assert.Equal(New Object() {1, 2, 3, 4, 5}, _Consumidos.ToArray())
    End Sub

    <Fact>
    Public Sub RespetaLimiteDeElementos()
        _Cola = New ColaAutomatica()
        _Cola.SetearConfiguracion("limite", True, 1000, 2)
        _Cola.Iniciar()
        ' The test relies on "a" and "b" still being pending when "c" arrives. The count of 2
        ' confirms this.
        Threading.Thread.Sleep(100)
        _Cola.AgregarElementoACola("a")
        _Cola.AgregarElementoACola("b")
        ' Going past the limit of 2 throws InsufficientExecutionStackException, and the element is
        ' not stored.
        Assert.Throws(Of InsufficientExecutionStackException)(Sub() _Cola.AgregarElementoACola("c"))
        Assert.Equal(2, _Cola.CantidadPendienteEnCola())
        _Cola.Detener()
        ' After Detener, adding throws an exception of exactly the type Exception.
        Assert.Throws(Of Exception)(Sub() _Cola.AgregarElementoACola("d"))
    End Sub

    ' A listener that throws, on a pool thread or on the worker, is reported as an error.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub AvisaErrorDelOyente(DesactivarMultiThreading As Boolean)
        Dim Cola As New ColaAutomatica()
        Dim Errores As New List(Of String)
        AddHandler Cola.evtElementoConsumidoDeCola, Sub(obj) Throw New InvalidOperationException("falla " & obj.ToString())
        AddHandler Cola.evtOcurrioErrorEnCola, Sub(Mensaje) Errores.Add(Mensaje)
        Cola.SetearConfiguracion("oyente", DesactivarMultiThreading, 5, 100)
        Cola.Iniciar()
        Cola.AgregarElementoACola(7)
        Dim Limite As Date = Now.AddSeconds(5)
        While Errores.Count = 0 AndAlso Now < Limite
            Threading.Thread.Sleep(10)
        End While
        Cola.Detener()
        ' Exactly one error is reported, and it carries the listener's message.
        Assert.Contains("falla 7", Assert.Single(Errores))
    End Sub

End Class
