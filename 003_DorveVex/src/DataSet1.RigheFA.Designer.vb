Option Strict Off
Option Explicit On


Partial Public Class DataSet1
    Inherits Global.System.Data.DataSet
    
    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class Q_Righe_FADataTable
        Inherits Global.System.Data.TypedTableBase(Of Q_Righe_FARow)
        
        Private columnImponibile As Global.System.Data.DataColumn
        
        Private columnIva As Global.System.Data.DataColumn
        
        Private columnCodice As Global.System.Data.DataColumn
        
        Private columnCodiceContatore As Global.System.Data.DataColumn
        
        Private columnID As Global.System.Data.DataColumn
        
        Private columnAliquota_IVA As Global.System.Data.DataColumn
        
        Private columnQta As Global.System.Data.DataColumn
        
        Private columnPrezzo_Unitario As Global.System.Data.DataColumn
        
        Private columnSconto As Global.System.Data.DataColumn
        
        Private columnCodice_Prodotto As Global.System.Data.DataColumn
        
        Private columnDescrizione As Global.System.Data.DataColumn
        
        Private columnTipologia As Global.System.Data.DataColumn
        
        Private columnID_Movimento As Global.System.Data.DataColumn
        
        Private columnCd_Iva As Global.System.Data.DataColumn
        
        Private columnCd_Transazione As Global.System.Data.DataColumn
        
        Private columnCodice_Prov As Global.System.Data.DataColumn
        
        Private columnDesIVA As Global.System.Data.DataColumn
        
        Private columnNotes As Global.System.Data.DataColumn
        
        Private columnImponibile_L As Global.System.Data.DataColumn
        
        Private columnIva_L As Global.System.Data.DataColumn
        
        Private columnDesManuale As Global.System.Data.DataColumn
        
        Private columnDes_Prov As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "Q_Righe_FA"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ImponibileColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnImponibile
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property IvaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIva
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CodiceColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodice
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CodiceContatoreColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodiceContatore
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property IDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnID
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property Aliquota_IVAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAliquota_IVA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property QtaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQta
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property Prezzo_UnitarioColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPrezzo_Unitario
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ScontoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSconto
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property Codice_ProdottoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodice_Prodotto
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DescrizioneColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDescrizione
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TipologiaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTipologia
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ID_MovimentoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnID_Movimento
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property Cd_IvaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCd_Iva
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property Cd_TransazioneColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCd_Transazione
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property Codice_ProvColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodice_Prov
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DesIVAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDesIVA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NotesColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNotes
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property Imponibile_LColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnImponibile_L
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property Iva_LColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIva_L
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DesManualeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDesManuale
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property Des_ProvColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDes_Prov
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
         Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As Q_Righe_FARow
            Get
                Return CType(Me.Rows(index),Q_Righe_FARow)
            End Get
        End Property
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event Q_Righe_FARowChanging As Q_Righe_FARowChangeEventHandler
        
    End Class
    
    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    Partial Public Class wTmp_Righe_FADataTable
        Inherits Global.System.Data.TypedTableBase(Of wTmp_Righe_FARow)
        
        Private columnCodice As Global.System.Data.DataColumn
        
        Private columnCodiceContatore As Global.System.Data.DataColumn
        
        Private columnIDK As Global.System.Data.DataColumn
        
        Private columnAliquota_IVA As Global.System.Data.DataColumn
        
        Private columnQta As Global.System.Data.DataColumn
        
        Private columnPrezzo_Unitario As Global.System.Data.DataColumn
        
        Private columnSconto As Global.System.Data.DataColumn
        
        Private columnCodice_Prodotto As Global.System.Data.DataColumn
        
        Private columnDescrizione As Global.System.Data.DataColumn
        
        Private columnTipologia As Global.System.Data.DataColumn
        
        Private columnID_Movimento As Global.System.Data.DataColumn
        
        Private columnCd_Iva As Global.System.Data.DataColumn
        
        Private columnCd_Transazione As Global.System.Data.DataColumn
        
        Private columnCodice_Prov As Global.System.Data.DataColumn
        
        Private columnCodiceContatore_Prov As Global.System.Data.DataColumn
        
        Private columnImponibile As Global.System.Data.DataColumn
        
        Private columnIva As Global.System.Data.DataColumn
        
        Private columnNotes As Global.System.Data.DataColumn
        
        Private columnImporto_Sconto As Global.System.Data.DataColumn
        
        Private columnImponibile_L As Global.System.Data.DataColumn
        
        Private columnIva_L As Global.System.Data.DataColumn
        
        Private columnHostName As Global.System.Data.DataColumn
        
        Private columnID As Global.System.Data.DataColumn
        
        Private columnData_Acquisto As Global.System.Data.DataColumn
        
        Private columnID_Prov As Global.System.Data.DataColumn
        
        Private columnData_Reg As Global.System.Data.DataColumn
        
        Private columnCodice_Cliente As Global.System.Data.DataColumn
        
        Private columnDesManuale As Global.System.Data.DataColumn
        
        Private columnDes_Prov As Global.System.Data.DataColumn
        
        Private columnCd_Iva_S As Global.System.Data.DataColumn
        
        Private columnAliquota_Iva_S As Global.System.Data.DataColumn
        
        Private columnIva_S As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function FindByIDK(ByVal IDK As Integer) As wTmp_Righe_FARow
            Return CType(Me.Rows.Find(New Object() {IDK}),wTmp_Righe_FARow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As wTmp_Righe_FADataTable = CType(MyBase.Clone,wTmp_Righe_FADataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New wTmp_Righe_FADataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnCodice = MyBase.Columns("Codice")
            Me.columnCodiceContatore = MyBase.Columns("CodiceContatore")
            Me.columnIDK = MyBase.Columns("IDK")
            Me.columnAliquota_IVA = MyBase.Columns("Aliquota_IVA")
            Me.columnQta = MyBase.Columns("Qta")
            Me.columnPrezzo_Unitario = MyBase.Columns("Prezzo_Unitario")
            Me.columnSconto = MyBase.Columns("Sconto")
            Me.columnCodice_Prodotto = MyBase.Columns("Codice_Prodotto")
            Me.columnDescrizione = MyBase.Columns("Descrizione")
            Me.columnTipologia = MyBase.Columns("Tipologia")
            Me.columnID_Movimento = MyBase.Columns("ID_Movimento")
            Me.columnCd_Iva = MyBase.Columns("Cd_Iva")
            Me.columnCd_Transazione = MyBase.Columns("Cd_Transazione")
            Me.columnCodice_Prov = MyBase.Columns("Codice_Prov")
            Me.columnCodiceContatore_Prov = MyBase.Columns("CodiceContatore_Prov")
            Me.columnImponibile = MyBase.Columns("Imponibile")
            Me.columnIva = MyBase.Columns("Iva")
            Me.columnNotes = MyBase.Columns("Notes")
            Me.columnImporto_Sconto = MyBase.Columns("Importo_Sconto")
            Me.columnImponibile_L = MyBase.Columns("Imponibile_L")
            Me.columnIva_L = MyBase.Columns("Iva_L")
            Me.columnHostName = MyBase.Columns("HostName")
            Me.columnID = MyBase.Columns("ID")
            Me.columnData_Acquisto = MyBase.Columns("Data_Acquisto")
            Me.columnID_Prov = MyBase.Columns("ID_Prov")
            Me.columnData_Reg = MyBase.Columns("Data_Reg")
            Me.columnCodice_Cliente = MyBase.Columns("Codice_Cliente")
            Me.columnDesManuale = MyBase.Columns("DesManuale")
            Me.columnDes_Prov = MyBase.Columns("Des_Prov")
            Me.columnCd_Iva_S = MyBase.Columns("Cd_Iva_S")
            Me.columnAliquota_Iva_S = MyBase.Columns("Aliquota_Iva_S")
            Me.columnIva_S = MyBase.Columns("Iva_S")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            Me.columnCodice = New Global.System.Data.DataColumn("Codice", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodice)
            Me.columnCodiceContatore = New Global.System.Data.DataColumn("CodiceContatore", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodiceContatore)
            Me.columnIDK = New Global.System.Data.DataColumn("IDK", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIDK)
            Me.columnAliquota_IVA = New Global.System.Data.DataColumn("Aliquota_IVA", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAliquota_IVA)
            Me.columnQta = New Global.System.Data.DataColumn("Qta", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQta)
            Me.columnPrezzo_Unitario = New Global.System.Data.DataColumn("Prezzo_Unitario", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPrezzo_Unitario)
            Me.columnSconto = New Global.System.Data.DataColumn("Sconto", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSconto)
            Me.columnCodice_Prodotto = New Global.System.Data.DataColumn("Codice_Prodotto", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodice_Prodotto)
            Me.columnDescrizione = New Global.System.Data.DataColumn("Descrizione", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDescrizione)
            Me.columnTipologia = New Global.System.Data.DataColumn("Tipologia", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTipologia)
            Me.columnID_Movimento = New Global.System.Data.DataColumn("ID_Movimento", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnID_Movimento)
            Me.columnCd_Iva = New Global.System.Data.DataColumn("Cd_Iva", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCd_Iva)
            Me.columnCd_Transazione = New Global.System.Data.DataColumn("Cd_Transazione", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCd_Transazione)
            Me.columnCodice_Prov = New Global.System.Data.DataColumn("Codice_Prov", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodice_Prov)
            Me.columnCodiceContatore_Prov = New Global.System.Data.DataColumn("CodiceContatore_Prov", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodiceContatore_Prov)
            Me.columnImponibile = New Global.System.Data.DataColumn("Imponibile", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnImponibile)
            Me.columnIva = New Global.System.Data.DataColumn("Iva", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIva)
            Me.columnNotes = New Global.System.Data.DataColumn("Notes", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNotes)
            Me.columnImporto_Sconto = New Global.System.Data.DataColumn("Importo_Sconto", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnImporto_Sconto)
            Me.columnImponibile_L = New Global.System.Data.DataColumn("Imponibile_L", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnImponibile_L)
            Me.columnIva_L = New Global.System.Data.DataColumn("Iva_L", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIva_L)
            Me.columnHostName = New Global.System.Data.DataColumn("HostName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnHostName)
            Me.columnID = New Global.System.Data.DataColumn("ID", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnID)
            Me.columnData_Acquisto = New Global.System.Data.DataColumn("Data_Acquisto", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnData_Acquisto)
            Me.columnID_Prov = New Global.System.Data.DataColumn("ID_Prov", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnID_Prov)
            Me.columnData_Reg = New Global.System.Data.DataColumn("Data_Reg", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnData_Reg)
            Me.columnCodice_Cliente = New Global.System.Data.DataColumn("Codice_Cliente", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodice_Cliente)
            Me.columnDesManuale = New Global.System.Data.DataColumn("DesManuale", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDesManuale)
            Me.columnDes_Prov = New Global.System.Data.DataColumn("Des_Prov", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDes_Prov)
            Me.columnCd_Iva_S = New Global.System.Data.DataColumn("Cd_Iva_S", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCd_Iva_S)
            Me.columnAliquota_Iva_S = New Global.System.Data.DataColumn("Aliquota_Iva_S", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAliquota_Iva_S)
            Me.columnIva_S = New Global.System.Data.DataColumn("Iva_S", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIva_S)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnIDK}, true))
            Me.columnCodice.AllowDBNull = false
            Me.columnCodice.MaxLength = 16
            Me.columnCodiceContatore.AllowDBNull = false
            Me.columnCodiceContatore.MaxLength = 4
            Me.columnIDK.AutoIncrement = true
            Me.columnIDK.AutoIncrementSeed = -1
            Me.columnIDK.AutoIncrementStep = -1
            Me.columnIDK.AllowDBNull = false
            Me.columnIDK.ReadOnly = true
            Me.columnIDK.Unique = true
            Me.columnCodice_Prodotto.MaxLength = 16
            Me.columnDescrizione.MaxLength = 255
            Me.columnCd_Iva.MaxLength = 4
            Me.columnCodice_Prov.MaxLength = 16
            Me.columnCodiceContatore_Prov.MaxLength = 4
            Me.columnImponibile.AllowDBNull = false
            Me.columnIva.AllowDBNull = false
            Me.columnNotes.MaxLength = 1000
            Me.columnImponibile_L.AllowDBNull = false
            Me.columnIva_L.AllowDBNull = false
            Me.columnHostName.MaxLength = 50
            Me.columnID.AllowDBNull = false
            Me.columnCodice_Cliente.MaxLength = 16
            Me.columnDesManuale.MaxLength = 1000
            Me.columnDes_Prov.MaxLength = 255
            Me.columnCd_Iva_S.MaxLength = 4
            Me.columnAliquota_Iva_S.AllowDBNull = false
            Me.columnIva_S.AllowDBNull = false
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewwTmp_Righe_FARow() As wTmp_Righe_FARow
            Return CType(Me.NewRow,wTmp_Righe_FARow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New wTmp_Righe_FARow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(wTmp_Righe_FARow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            RaiseEvent wTmp_Righe_FARowChanged(Me, New wTmp_Righe_FARowChangeEvent(CType(e.Row,wTmp_Righe_FARow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent wTmp_Righe_FARowChanging(Me, New wTmp_Righe_FARowChangeEvent(CType(e.Row,wTmp_Righe_FARow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent wTmp_Righe_FARowDeleted(Me, New wTmp_Righe_FARowChangeEvent(CType(e.Row,wTmp_Righe_FARow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent wTmp_Righe_FARowDeleting(Me, New wTmp_Righe_FARowChangeEvent(CType(e.Row,wTmp_Righe_FARow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemovewTmp_Righe_FARow(ByVal row As wTmp_Righe_FARow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As DataSet1 = New DataSet1()
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "wTmp_Righe_FADataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
End Class
