' Example caller standing in for point-of-sale software (not part of the product): through .NET
' Remoting it lists the terminals connected to the bridge, sends BVERQC (the bridge's version)
' and prints a voucher, then prints each answer or error.
'   mono EjemploPOS.exe [HOST] [PUERTO_BRIDGE] [PUERTO_IMPRESION] [IMPRESORA]
' (defaults: 127.0.0.1 2986 2987, the bridge's default printer)
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports WelmeVo.BridgeUSB.NET.Interface.IBridgeUSB
Imports WelmeVo.BridgeUSB.NET.Interface.IImpresion

Module EjemploPOS

    Function Main(ByVal args As String()) As Integer
        Dim Host As String = If(args.Length > 0, args(0), "127.0.0.1")
        Dim PuertoBridge As String = If(args.Length > 1, args(1), "2986")
        Dim PuertoImpresion As String = If(args.Length > 2, args(2), "2987")
        Dim Impresora As String = If(args.Length > 3, args(3), "")
        Dim Errores As Integer = 0
        ChannelServices.RegisterChannel(New TcpClientChannel(), False)

        Dim Bridge As IBridgeUSB = CType(Activator.GetObject(GetType(IBridgeUSB), "tcp://" & Host & ":" & PuertoBridge & "/BridgeUSB"), IBridgeUSB)
        Try
            Dim Tabla As DataTable = Bridge.ListaDePOSConectados()
            Console.WriteLine("POS conectados: " & Tabla.Rows.Count)
            For Each Fila As DataRow In Tabla.Rows
                Console.WriteLine("  " & String.Join(" | ", Fila.ItemArray))
            Next
        Catch ex As Exception
            Console.WriteLine("ListaDePOSConectados: ERROR " & ex.Message)
            Errores += 1
        End Try

        Try
            Dim Datos As String = "BVERQC<FS>"
            Dim Mensaje As String = "<INICMD>" & Datos & "<FINCMD><LRC>" & Datos.Length.ToString.PadLeft(5, "0"c)
            Console.WriteLine("BVERQC: " & Bridge.EnviarDatosAlPOS("", "", Mensaje, 30))
        Catch ex As Exception
            Console.WriteLine("BVERQC: ERROR " & ex.Message)
            Errores += 1
        End Try

        Dim Impresion As IImpresion = CType(Activator.GetObject(GetType(IImpresion), "tcp://" & Host & ":" & PuertoImpresion & "/Impresion"), IImpresion)
        Try
            Dim Voucher As String = "<LOGO>" & vbCrLf & "<G>COMPRA" & vbCrLf & "<C>Terminal 0001  " & Now.ToString("dd/MM/yyyy HH:mm") & vbCrLf &
                                    "<M>TOTAL <N>$ 100,00</N>" & vbCrLf & "<BARRAS>000123456789" & vbCrLf & "<CORTE>"
            Impresion.Imprimir(0, Impresora, 1, Voucher)
            Console.WriteLine("Imprimir: OK")
        Catch ex As Exception
            Console.WriteLine("Imprimir: ERROR " & ex.Message)
            Errores += 1
        End Try

        Return If(Errores = 0, 0, 1)
    End Function

End Module
