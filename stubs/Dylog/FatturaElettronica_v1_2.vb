' Stands in for the FatturaElettronica_v1_2 object model of the Dylog e-invoice component: the FatturaPA 1.2 elements
' its callers fill. Each class writes its own elements in the order of the FatturaPA 1.2 schema; members left Nothing
' are left out, list members repeat in the order they were added, values are written as given.

Namespace FatturaElettronica_v1_2

    Friend Interface INodo
        Sub WriteTo(ByVal w As XmlWriter)
    End Interface

    Friend Module Scrittura
        Sub Valore(ByVal w As XmlWriter, ByVal Nome As String, ByVal v As String)
            If v IsNot Nothing Then w.WriteElementString(Nome, v)
        End Sub

        Sub Nodo(ByVal w As XmlWriter, ByVal Nome As String, ByVal n As INodo)
            If n Is Nothing Then Exit Sub
            w.WriteStartElement(Nome)
            n.WriteTo(w)
            w.WriteEndElement()
        End Sub

        Sub Nodi(Of T As INodo)(ByVal w As XmlWriter, ByVal Nome As String, ByVal Lista As List(Of T))
            For Each n As T In Lista
                Nodo(w, Nome, n)
            Next
        End Sub

        Sub Valori(ByVal w As XmlWriter, ByVal Nome As String, ByVal Lista As List(Of String))
            For Each v As String In Lista
                Valore(w, Nome, v)
            Next
        End Sub
    End Module

    Public Class FatturaElettronicaType
        Implements INodo
        Public FatturaElettronicaHeader As FatturaElettronicaHeaderType
        Public versione As String
        Private Body As New List(Of FatturaElettronicaBodyType)

        Public Sub AddFatturaElettronicaBody(ByVal b As FatturaElettronicaBodyType)
            Body.Add(b)
        End Sub

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Nodo(w, "FatturaElettronicaHeader", FatturaElettronicaHeader)
            Nodi(w, "FatturaElettronicaBody", Body)
        End Sub
    End Class

    Public Class FatturaElettronicaHeaderType
        Implements INodo
        Public DatiTrasmissione As DatiTrasmissioneType
        Public CedentePrestatore As CedentePrestatoreType
        Public CessionarioCommittente As CessionarioCommittenteType

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Nodo(w, "DatiTrasmissione", DatiTrasmissione)
            Nodo(w, "CedentePrestatore", CedentePrestatore)
            Nodo(w, "CessionarioCommittente", CessionarioCommittente)
        End Sub
    End Class

    Public Class DatiTrasmissioneType
        Implements INodo
        Public IdTrasmittente As IdFiscaleType
        Public ProgressivoInvio As String
        Public FormatoTrasmissione As String
        Public CodiceDestinatario As String
        Public ContattiTrasmittente As ContattiTrasmittenteType
        Public PECDestinatario As String

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Nodo(w, "IdTrasmittente", IdTrasmittente)
            Valore(w, "ProgressivoInvio", ProgressivoInvio)
            Valore(w, "FormatoTrasmissione", FormatoTrasmissione)
            Valore(w, "CodiceDestinatario", CodiceDestinatario)
            Nodo(w, "ContattiTrasmittente", ContattiTrasmittente)
            Valore(w, "PECDestinatario", PECDestinatario)
        End Sub
    End Class

    Public Class IdFiscaleType
        Implements INodo
        Public IdPaese As String
        Public IdCodice As String

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Valore(w, "IdPaese", IdPaese)
            Valore(w, "IdCodice", IdCodice)
        End Sub
    End Class

    Public Class ContattiTrasmittenteType
        Implements INodo

        ''' <summary>
        ''' The body is empty, so a ContattiTrasmittente that is set comes out as an element with no
        ''' children; the FatturaPA 1.2 schema gives this element optional Telefono and Email
        ''' children, which this stub neither holds nor writes.
        ''' </summary>
        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
        End Sub
    End Class

    Public Class AnagraficaType
        Implements INodo
        Public Denominazione As String
        Public Nome As String
        Public Cognome As String

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Valore(w, "Denominazione", Denominazione)
            Valore(w, "Nome", Nome)
            Valore(w, "Cognome", Cognome)
        End Sub
    End Class

    Public Class CedentePrestatoreType
        Implements INodo
        Public DatiAnagrafici As DatiAnagraficiCedenteType
        Public Sede As IndirizzoType

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Nodo(w, "DatiAnagrafici", DatiAnagrafici)
            Nodo(w, "Sede", Sede)
        End Sub
    End Class

    Public Class DatiAnagraficiCedenteType
        Implements INodo
        Public IdFiscaleIVA As IdFiscaleType
        Public Anagrafica As AnagraficaType
        Public RegimeFiscale As String

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Nodo(w, "IdFiscaleIVA", IdFiscaleIVA)
            Nodo(w, "Anagrafica", Anagrafica)
            Valore(w, "RegimeFiscale", RegimeFiscale)
        End Sub
    End Class

    Public Class IndirizzoType
        Implements INodo
        Public Indirizzo As String
        Public CAP As String
        Public Comune As String
        Public Provincia As String
        Public Nazione As String

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Valore(w, "Indirizzo", Indirizzo)
            Valore(w, "CAP", CAP)
            Valore(w, "Comune", Comune)
            Valore(w, "Provincia", Provincia)
            Valore(w, "Nazione", Nazione)
        End Sub
    End Class

    Public Class CessionarioCommittenteType
        Implements INodo
        Public DatiAnagrafici As DatiAnagraficiCessionarioType
        Public Sede As IndirizzoType

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Nodo(w, "DatiAnagrafici", DatiAnagrafici)
            Nodo(w, "Sede", Sede)
        End Sub
    End Class

    Public Class DatiAnagraficiCessionarioType
        Implements INodo
        Public IdFiscaleIVA As IdFiscaleType
        Public CodiceFiscale As String
        Public Anagrafica As AnagraficaType

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Nodo(w, "IdFiscaleIVA", IdFiscaleIVA)
            Valore(w, "CodiceFiscale", CodiceFiscale)
            Nodo(w, "Anagrafica", Anagrafica)
        End Sub
    End Class

    Public Class FatturaElettronicaBodyType
        Implements INodo
        Public DatiGenerali As DatiGeneraliType
        Public DatiBeniServizi As DatiBeniServiziType
        Private DatiPagamento As New List(Of DatiPagamentoType)

        Public Sub AddDatoPagamento(ByVal p As DatiPagamentoType)
            DatiPagamento.Add(p)
        End Sub

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Nodo(w, "DatiGenerali", DatiGenerali)
            Nodo(w, "DatiBeniServizi", DatiBeniServizi)
            Nodi(w, "DatiPagamento", DatiPagamento)
        End Sub
    End Class

    Public Class DatiGeneraliType
        Implements INodo
        Public DatiGeneraliDocumento As DatiGeneraliDocumentoType
        Private DatiContratto As New List(Of DatiDocumentiCorrelatiType)
        Private DatiFattureCollegate As New List(Of DatiDocumentiCorrelatiType)

        Public Sub AddDatoContratto(ByVal d As DatiDocumentiCorrelatiType)
            DatiContratto.Add(d)
        End Sub

        Public Sub AddDatoFattureCollegate(ByVal d As DatiDocumentiCorrelatiType)
            DatiFattureCollegate.Add(d)
        End Sub

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Nodo(w, "DatiGeneraliDocumento", DatiGeneraliDocumento)
            Nodi(w, "DatiContratto", DatiContratto)
            Nodi(w, "DatiFattureCollegate", DatiFattureCollegate)
        End Sub
    End Class

    Public Class DatiGeneraliDocumentoType
        Implements INodo
        Public TipoDocumento As String
        Public Divisa As String
        Public Data As String
        Public Numero As String
        Public DatiBollo As DatiBolloType
        Public ImportoTotaleDocumento As String
        Private Causale As New List(Of String)

        Public Sub AddCausale(ByVal s As String)
            Causale.Add(s)
        End Sub

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Valore(w, "TipoDocumento", TipoDocumento)
            Valore(w, "Divisa", Divisa)
            Valore(w, "Data", Data)
            Valore(w, "Numero", Numero)
            Nodo(w, "DatiBollo", DatiBollo)
            Valore(w, "ImportoTotaleDocumento", ImportoTotaleDocumento)
            Valori(w, "Causale", Causale)
        End Sub
    End Class

    Public Class DatiDocumentiCorrelatiType
        Implements INodo
        Public IdDocumento As String
        Public Data As String
        Public CodiceCUP As String
        Public CodiceCIG As String

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Valore(w, "IdDocumento", IdDocumento)
            Valore(w, "Data", Data)
            Valore(w, "CodiceCUP", CodiceCUP)
            Valore(w, "CodiceCIG", CodiceCIG)
        End Sub
    End Class

    Public Class DatiBolloType
        Implements INodo
        Public BolloVirtuale As String
        Public ImportoBollo As String

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Valore(w, "BolloVirtuale", BolloVirtuale)
            Valore(w, "ImportoBollo", ImportoBollo)
        End Sub
    End Class

    Public Class DatiBeniServiziType
        Implements INodo
        Private DettaglioLinee As New List(Of DettaglioLineeType)
        Private DatiRiepilogo As New List(Of DatiRiepilogoType)

        Public Sub AddDettaglioLinee(ByVal l As DettaglioLineeType)
            DettaglioLinee.Add(l)
        End Sub

        Public Sub AddDatiRiepilogo(ByVal r As DatiRiepilogoType)
            DatiRiepilogo.Add(r)
        End Sub

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Nodi(w, "DettaglioLinee", DettaglioLinee)
            Nodi(w, "DatiRiepilogo", DatiRiepilogo)
        End Sub
    End Class

    Public Class DettaglioLineeType
        Implements INodo
        Public NumeroLinea As String
        Public Descrizione As String
        Public Quantita As String
        Public DataInizioPeriodo As String
        Public DataFinePeriodo As String
        Public PrezzoUnitario As String
        Public PrezzoTotale As String
        Public AliquotaIVA As String
        Public Natura As String

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Valore(w, "NumeroLinea", NumeroLinea)
            Valore(w, "Descrizione", Descrizione)
            Valore(w, "Quantita", Quantita)
            Valore(w, "DataInizioPeriodo", DataInizioPeriodo)
            Valore(w, "DataFinePeriodo", DataFinePeriodo)
            Valore(w, "PrezzoUnitario", PrezzoUnitario)
            Valore(w, "PrezzoTotale", PrezzoTotale)
            Valore(w, "AliquotaIVA", AliquotaIVA)
            Valore(w, "Natura", Natura)
        End Sub
    End Class

    Public Class DatiRiepilogoType
        Implements INodo
        Public AliquotaIVA As String
        Public Natura As String
        Public ImponibileImporto As String
        Public Imposta As String
        Public EsigibilitaIVA As String
        Public RiferimentoNormativo As String

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Valore(w, "AliquotaIVA", AliquotaIVA)
            Valore(w, "Natura", Natura)
            Valore(w, "ImponibileImporto", ImponibileImporto)
            Valore(w, "Imposta", Imposta)
            Valore(w, "EsigibilitaIVA", EsigibilitaIVA)
            Valore(w, "RiferimentoNormativo", RiferimentoNormativo)
        End Sub
    End Class

    Public Class DatiPagamentoType
        Implements INodo
        Public CondizioniPagamento As String
        Private DettaglioPagamento As New List(Of DettaglioPagamentoType)

        Public Sub AddDettaglioPagamento(ByVal d As DettaglioPagamentoType)
            DettaglioPagamento.Add(d)
        End Sub

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Valore(w, "CondizioniPagamento", CondizioniPagamento)
            Nodi(w, "DettaglioPagamento", DettaglioPagamento)
        End Sub
    End Class

    Public Class DettaglioPagamentoType
        Implements INodo
        Public ModalitaPagamento As String
        Public DataScadenzaPagamento As String
        Public ImportoPagamento As String
        Public IBAN As String

        Friend Sub WriteTo(ByVal w As XmlWriter) Implements INodo.WriteTo
            Valore(w, "ModalitaPagamento", ModalitaPagamento)
            Valore(w, "DataScadenzaPagamento", DataScadenzaPagamento)
            Valore(w, "ImportoPagamento", ImportoPagamento)
            Valore(w, "IBAN", IBAN)
        End Sub
    End Class

End Namespace
