Option Strict Off
Option Explicit On

Partial Public Class DataSet1
    Inherits Global.System.Data.DataSet
    
    Partial Public Class wTmp_Righe_FARow
        Inherits Global.System.Data.DataRow
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property IDK() As Integer
            Get
                Return CType(Me(Me.tablewTmp_Righe_FA.IDKColumn),Integer)
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.IDKColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Aliquota_IVA() As Double
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.Aliquota_IVAColumn),Double)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Aliquota_IVA' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Aliquota_IVAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Qta() As Double
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.QtaColumn),Double)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Qta' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.QtaColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Prezzo_Unitario() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.Prezzo_UnitarioColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Prezzo_Unitario' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Prezzo_UnitarioColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Sconto() As Double
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.ScontoColumn),Double)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Sconto' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.ScontoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Codice_Prodotto() As String
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.Codice_ProdottoColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Codice_Prodotto' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Codice_ProdottoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Descrizione() As String
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.DescrizioneColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Descrizione' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.DescrizioneColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Tipologia() As Short
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.TipologiaColumn),Short)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Tipologia' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.TipologiaColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ID_Movimento() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.ID_MovimentoColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ID_Movimento' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.ID_MovimentoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Cd_Iva() As String
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.Cd_IvaColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Cd_Iva' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Cd_IvaColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Cd_Transazione() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.Cd_TransazioneColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Cd_Transazione' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Cd_TransazioneColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Codice_Prov() As String
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.Codice_ProvColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Codice_Prov' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Codice_ProvColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CodiceContatore_Prov() As String
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.CodiceContatore_ProvColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'CodiceContatore_Prov' in table 'wTmp_Righe_FA' is DBNu"& _ 
                            "ll.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.CodiceContatore_ProvColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Imponibile() As Decimal
            Get
                Return CType(Me(Me.tablewTmp_Righe_FA.ImponibileColumn),Decimal)
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.ImponibileColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Iva() As Decimal
            Get
                Return CType(Me(Me.tablewTmp_Righe_FA.IvaColumn),Decimal)
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.IvaColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Notes() As String
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.NotesColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Notes' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.NotesColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Importo_Sconto() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.Importo_ScontoColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Importo_Sconto' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Importo_ScontoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Imponibile_L() As Decimal
            Get
                Return CType(Me(Me.tablewTmp_Righe_FA.Imponibile_LColumn),Decimal)
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Imponibile_LColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Iva_L() As Decimal
            Get
                Return CType(Me(Me.tablewTmp_Righe_FA.Iva_LColumn),Decimal)
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Iva_LColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property HostName() As String
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.HostNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'HostName' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.HostNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ID() As Integer
            Get
                Return CType(Me(Me.tablewTmp_Righe_FA.IDColumn),Integer)
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.IDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Data_Acquisto() As Date
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.Data_AcquistoColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Data_Acquisto' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Data_AcquistoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ID_Prov() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.ID_ProvColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ID_Prov' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.ID_ProvColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Data_Reg() As Date
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.Data_RegColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Data_Reg' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Data_RegColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Codice_Cliente() As String
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.Codice_ClienteColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Codice_Cliente' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Codice_ClienteColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DesManuale() As String
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.DesManualeColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DesManuale' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.DesManualeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Des_Prov() As String
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.Des_ProvColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Des_Prov' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Des_ProvColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Cd_Iva_S() As String
            Get
                Try 
                    Return CType(Me(Me.tablewTmp_Righe_FA.Cd_Iva_SColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Cd_Iva_S' in table 'wTmp_Righe_FA' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Cd_Iva_SColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Aliquota_Iva_S() As Double
            Get
                Return CType(Me(Me.tablewTmp_Righe_FA.Aliquota_Iva_SColumn),Double)
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Aliquota_Iva_SColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Iva_S() As Decimal
            Get
                Return CType(Me(Me.tablewTmp_Righe_FA.Iva_SColumn),Decimal)
            End Get
            Set
                Me(Me.tablewTmp_Righe_FA.Iva_SColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsAliquota_IVANull() As Boolean
            Return Me.IsNull(Me.tablewTmp_Righe_FA.Aliquota_IVAColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetAliquota_IVANull()
            Me(Me.tablewTmp_Righe_FA.Aliquota_IVAColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsQtaNull() As Boolean
            Return Me.IsNull(Me.tablewTmp_Righe_FA.QtaColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetQtaNull()
            Me(Me.tablewTmp_Righe_FA.QtaColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsPrezzo_UnitarioNull() As Boolean
            Return Me.IsNull(Me.tablewTmp_Righe_FA.Prezzo_UnitarioColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetPrezzo_UnitarioNull()
            Me(Me.tablewTmp_Righe_FA.Prezzo_UnitarioColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsScontoNull() As Boolean
            Return Me.IsNull(Me.tablewTmp_Righe_FA.ScontoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetScontoNull()
            Me(Me.tablewTmp_Righe_FA.ScontoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCodice_ProdottoNull() As Boolean
            Return Me.IsNull(Me.tablewTmp_Righe_FA.Codice_ProdottoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCodice_ProdottoNull()
            Me(Me.tablewTmp_Righe_FA.Codice_ProdottoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDescrizioneNull() As Boolean
            Return Me.IsNull(Me.tablewTmp_Righe_FA.DescrizioneColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDescrizioneNull()
            Me(Me.tablewTmp_Righe_FA.DescrizioneColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTipologiaNull() As Boolean
            Return Me.IsNull(Me.tablewTmp_Righe_FA.TipologiaColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetTipologiaNull()
            Me(Me.tablewTmp_Righe_FA.TipologiaColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsID_MovimentoNull() As Boolean
            Return Me.IsNull(Me.tablewTmp_Righe_FA.ID_MovimentoColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetID_MovimentoNull()
            Me(Me.tablewTmp_Righe_FA.ID_MovimentoColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCd_IvaNull() As Boolean
            Return Me.IsNull(Me.tablewTmp_Righe_FA.Cd_IvaColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCd_IvaNull()
            Me(Me.tablewTmp_Righe_FA.Cd_IvaColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCd_TransazioneNull() As Boolean
            Return Me.IsNull(Me.tablewTmp_Righe_FA.Cd_TransazioneColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCd_TransazioneNull()
            Me(Me.tablewTmp_Righe_FA.Cd_TransazioneColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCodice_ProvNull() As Boolean
            Return Me.IsNull(Me.tablewTmp_Righe_FA.Codice_ProvColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCodice_ProvNull()
            Me(Me.tablewTmp_Righe_FA.Codice_ProvColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCodiceContatore_ProvNull() As Boolean
            Return Me.IsNull(Me.tablewTmp_Righe_FA.CodiceContatore_ProvColumn)
        End Function
        
    End Class
    
End Class
