' Each web method passes its arguments unchanged to the method of the same name on the
' InternalFormulas instance in Formulas and returns that method's string. The service itself does
' no parsing, validation or error handling. ASP.NET creates a new service object for each request,
' so Formulas is rebuilt per call and this class keeps no state between calls.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

''' <summary>
''' The formula functions of InternalFormulas as a SOAP service (WFContent/WebServices/SelbeRaFormulas.asmx): the
''' forms' formula data sources read its WSDL for the methods and their parameters, and call them for their text
''' results.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Public Class SelbeRaFormulas
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Formulas is the only field, and every web method uses it.
    ''' </summary>
    Private ReadOnly Formulas As New InternalFormulas()

    ''' <summary>
    ''' Web method names and parameter names become WSDL operations and elements. Renaming one
    ''' changes what the forms' data sources find and call.
    ''' </summary>
    <WebMethod()>
    Public Function Media(valor1 As String, valor2 As String, valor3 As String, valor4 As String, valor5 As String, valor6 As String) As String
        Return Formulas.Media(valor1, valor2, valor3, valor4, valor5, valor6)
    End Function

    <WebMethod()>
    Public Function Somar(valor1 As String, valor2 As String, valor3 As String, valor4 As String, valor5 As String, valor6 As String) As String
        Return Formulas.Somar(valor1, valor2, valor3, valor4, valor5, valor6)
    End Function

    <WebMethod()>
    Public Function Subtrair(valor1 As String, valor2 As String, valor3 As String, valor4 As String, valor5 As String, valor6 As String) As String
        Return Formulas.Subtrair(valor1, valor2, valor3, valor4, valor5, valor6)
    End Function

    <WebMethod()>
    Public Function Multiplicar(valor1 As String, valor2 As String, valor3 As String, valor4 As String, valor5 As String, valor6 As String) As String
        Return Formulas.Multiplicar(valor1, valor2, valor3, valor4, valor5, valor6)
    End Function

    ''' <summary>
    ''' Dividir is the only arithmetic method with two operands rather than six.
    ''' </summary>
    <WebMethod()>
    Public Function Dividir(valor1 As String, valor2 As String) As String
        Return Formulas.Dividir(valor1, valor2)
    End Function

    ''' <summary>
    ''' Dates are typed as DateTime, so the SOAP layer parses them. Malformed date text faults
    ''' before InternalFormulas is reached.
    ''' </summary>
    <WebMethod()>
    Public Function CalcularDiasCorridos(dataInicial As DateTime, dataFinal As DateTime) As String
        Return Formulas.CalcularDiasCorridos(dataInicial, dataFinal)
    End Function

    <WebMethod()>
    Public Function AdicionarHorasCorridas(dataInicial As DateTime, quantidadeHoras As String) As String
        Return Formulas.AdicionarHorasCorridas(dataInicial, quantidadeHoras)
    End Function

    <WebMethod()>
    Public Function AdicionarDiasCorridos(dataInicial As DateTime, quantidadeDias As String) As String
        Return Formulas.AdicionarDiasCorridos(dataInicial, quantidadeDias)
    End Function

    ''' <summary>
    ''' This takes an etapaItemId, while AdicionarHorasUteisProcesso takes a processoId. Both are
    ''' forwarded as given.
    ''' </summary>
    <WebMethod()>
    Public Function AdicionarHorasUteis(dataInicial As DateTime, quantidadeHoras As String, etapaItemId As Integer) As String
        Return Formulas.AdicionarHorasUteis(dataInicial, quantidadeHoras, etapaItemId)
    End Function

    <WebMethod()>
    Public Function AdicionarHorasUteisProcesso(dataInicial As DateTime, quantidadeHoras As String, processoId As Integer) As String
        Return Formulas.AdicionarHorasUteisProcesso(dataInicial, quantidadeHoras, processoId)
    End Function

    <WebMethod()>
    Public Function PorcentagemAte100(valorTotal As String, valorParcial As String) As String
        Return Formulas.PorcentagemAte100(valorTotal, valorParcial)
    End Function

    <WebMethod()>
    Public Function PercentualAte100(valor As String, porcentagemAte100 As String) As String
        Return Formulas.PercentualAte100(valor, porcentagemAte100)
    End Function

    <WebMethod()>
    Public Function ValorMaximo(valor1 As String, valor2 As String, valor3 As String, valor4 As String, valor5 As String, valor6 As String) As String
        Return Formulas.ValorMaximo(valor1, valor2, valor3, valor4, valor5, valor6)
    End Function

    <WebMethod()>
    Public Function ReplicaValorText(valor As String) As String
        Return Formulas.ReplicaValorText(valor)
    End Function

    <WebMethod()>
    Public Function Concatenar(valor1 As String, valor2 As String, valor3 As String, valor4 As String, valor5 As String, valor6 As String) As String
        Return Formulas.Concatenar(valor1, valor2, valor3, valor4, valor5, valor6)
    End Function

End Class
