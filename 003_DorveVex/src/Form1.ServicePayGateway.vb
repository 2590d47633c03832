' Extends the partial Form1 class with one Integer-returning function that takes an operation
' number, two Long identifiers and an operator code string.
Imports System.Xml.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports System.Linq.Expressions

Partial Public Class Form1

    Public Function Gestione_ServicePay_Gateway(op As Integer, IDRifTrans As Long, IDRifRata As Long, Codice_Operatore As String) As Integer

    End Function

End Class
