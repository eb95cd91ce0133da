' Declares the document kinds returned by the distribution query and the contracts of the
' collection that stores them. iNotas adds, counts and removes entries, and iNotasX lists the
' fields Consultar fills for each document.
Option Strict Off
Option Explicit On

''' <summary>
''' Consultar sets these from each docZip schema name. The two invoice kinds get their fields
''' parsed; the two event kinds do not.
''' </summary>
Public Enum TP_RespostaDFe
        resNFe = 1
        procNFe = 2
        resEvento = 3
        procEventoNFe = 4
End Enum

Public Interface iNotas
    Function Add() As NotasX
    ReadOnly Property Count() As Integer
    Sub Remove(ByRef vntIndexKey As Object)
End Interface
Public Interface iNotasX
    Property Chave() As String
    Property NumeroNota() As String
    Property Serie() As String
    Property CNPJ() As String
    Property Nome() As String
    Property IE() As String
    Property Data_Emissao() As String
    Property Tipo_NFe() As String
    Property Valor() As String
    Property digVal() As String
    Property Data_Autorizacao() As String
    Property Situacao_NFE() As String
    Property NSU() As String
    Property Schema() As TP_RespostaDFe
    Property DocZip() As String
    Property strDocXml() As String
    Property Protocolo_Autorizacao() As String
End Interface
