' Stands in for Dylog.FatturaPA, the component that writes an e-invoice (FatturaPA 1.2) as an XML file from the
' FatturaElettronica_v1_2 objects it is given.

Namespace Dylog.FatturaPA

    Public Class FatturaPAManager

        Private Const NS As String = "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2"

        Public [Error] As String = ""
        Public LicenseID As String

        ''' <summary>Writes the invoice to FileName (UTF-8); a failure is reported in Error and leaves no file.</summary>
        Public Sub SaveFatturaPA_v1_2(ByVal Fattura As FatturaElettronica_v1_2.FatturaElettronicaType, ByVal FileName As String)
            [Error] = ""
            Dim Impostazioni As New XmlWriterSettings
            Impostazioni.Encoding = New UTF8Encoding(False)
            Impostazioni.Indent = True
            Try
                Using Flusso As New FileStream(FileName, FileMode.Create, FileAccess.Write)
                    Using w As XmlWriter = XmlWriter.Create(Flusso, Impostazioni)
                        w.WriteStartDocument()
                        w.WriteStartElement("p", "FatturaElettronica", NS)
                        w.WriteAttributeString("versione", Fattura.versione)
                        Fattura.WriteTo(w)
                        w.WriteEndElement()
                        w.WriteEndDocument()
                    End Using
                End Using
            Catch ex As Exception
                [Error] = ex.Message
                If File.Exists(FileName) Then File.Delete(FileName)
            End Try
        End Sub

    End Class

End Namespace
