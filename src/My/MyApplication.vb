' .NET en Linux no tiene Microsoft.VisualBasic.ApplicationServices: sólo lo que el código lee de
' My.Application.
Namespace My

    Partial Friend Class MyApplication
        ''' <summary>
        ''' Cultura del hilo actual, como la da ApplicationBase.Culture
        ''' </summary>
        Public ReadOnly Property Culture As Global.System.Globalization.CultureInfo
            Get
                Return Global.System.Threading.Thread.CurrentThread.CurrentCulture
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MyProject
        Private ReadOnly instance As New MyApplication()

        Friend ReadOnly Property Application As MyApplication
            Get
                Return instance
            End Get
        End Property
    End Module
End Namespace
