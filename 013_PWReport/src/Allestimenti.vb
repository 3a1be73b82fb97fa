' Extends the typed DataSet Allestimenti with a NoteTestata table of three string columns and a
' strongly typed AllVen row. The base NewRow routes note-table row creation through
' NewRowFromBuilder, so the table hands out NoteTestataRow objects. The table's change and delete
' hooks pass each row on as typed NoteTestata events after the base handling runs. Typed column
' fields are set by InitClass when the columns are built, and are bound again by name in InitVars
' after cloning. GetTypedTableSchema describes the table for XML schema export and adds the
' dataset schema to the caller's set unless a matching one is already there, while AllVenRow reads
' and writes AllVen fields through column references cached from its owning table.
Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Xml.Schema

Partial Public Class Allestimenti
    Inherits DataSet

    Partial Public Class NoteTestataDataTable
        Inherits TypedTableBase(Of NoteTestataRow)

        ''' <summary>
        ''' Builds a row through NewRow and fills it through ItemArray, whose positions follow the
        ''' column order set in InitClass: CHIAVEALLESTIMENTO, NOTA, POSIZIONE. For example,
        ''' AddNoteTestataRow("K1", "note", "T") gives a row holding those three values in that
        ''' order. Rows.Add attaches the row and raises the change hooks below with an Add action,
        ''' so the row is already in the table when it is returned.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Overloads Function AddNoteTestataRow(ByVal CHIAVEALLESTIMENTO As String, ByVal NOTA As String, ByVal POSIZIONE As String) As NoteTestataRow
            Dim rowNoteTestataRow As NoteTestataRow = CType(Me.NewRow, NoteTestataRow)
            Dim columnValuesArray() As Object = New Object() {CHIAVEALLESTIMENTO, NOTA, POSIZIONE}
            rowNoteTestataRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowNoteTestataRow)
            Return rowNoteTestataRow
        End Function

        ''' <summary>
        ''' The base Clone copies the column structure into a fresh instance made by CreateInstance,
        ''' and InitVars then looks the columns up by name so that the clone's typed column fields
        ''' refer to its own copied columns.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Overrides Function Clone() As DataTable
            Dim cln As NoteTestataDataTable = CType(MyBase.Clone, NoteTestataDataTable)
            cln.InitVars()
            Return cln
        End Function

        ''' <summary>
        ''' The base class uses this when cloning to get an empty instance of the derived type,
        ''' which lets Clone cast the result back to NoteTestataDataTable.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Protected Overrides Function CreateInstance() As DataTable
            Return New NoteTestataDataTable()
        End Function

        ''' <summary>
        ''' Binds the cached column fields to the columns found by name in the current collection. A
        ''' name that is not present leaves its field as Nothing, so renaming a column in InitClass
        ''' needs the matching name here too.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Friend Sub InitVars()
            Me.columnCHIAVEALLESTIMENTO = MyBase.Columns("CHIAVEALLESTIMENTO")
            Me.columnNOTA = MyBase.Columns("NOTA")
            Me.columnPOSIZIONE = MyBase.Columns("POSIZIONE")
        End Sub

        ''' <summary>
        ''' Creates the three String columns with no expression and with MappingType.Element, so
        ''' each value is written as a child element in XML. They are added in the order that
        ''' AddNoteTestataRow relies on for its ItemArray.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Private Sub InitClass()
            Me.columnCHIAVEALLESTIMENTO = New DataColumn("CHIAVEALLESTIMENTO", GetType(String), Nothing, MappingType.Element)
            MyBase.Columns.Add(Me.columnCHIAVEALLESTIMENTO)
            Me.columnNOTA = New DataColumn("NOTA", GetType(String), Nothing, MappingType.Element)
            MyBase.Columns.Add(Me.columnNOTA)
            Me.columnPOSIZIONE = New DataColumn("POSIZIONE", GetType(String), Nothing, MappingType.Element)
            MyBase.Columns.Add(Me.columnPOSIZIONE)
        End Sub

        ''' <summary>
        ''' Returns a detached typed row with this table's schema; it becomes part of the table only
        ''' once it is passed to Rows.Add.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Function NewNoteTestataRow() As NoteTestataRow
            Return CType(Me.NewRow, NoteTestataRow)
        End Function

        ''' <summary>
        ''' The base NewRow calls this, so the rows this table makes are NoteTestataRow objects and
        ''' the casts in AddNoteTestataRow and in the event hooks succeed.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New NoteTestataRow(builder)
        End Function

        ''' <summary>
        ''' Tells the base class which row type this table holds, so it matches the type built in
        ''' NewRowFromBuilder.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Protected Overrides Function GetRowType() As System.Type
            Return GetType(NoteTestataRow)
        End Function

        ''' <summary>
        ''' Runs the base handling first, so handlers on the base RowChanged event see the change
        ''' before the typed NoteTestataRowChanged event. The typed event carries the same row, cast
        ''' to NoteTestataRow, and the same action.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Protected Overrides Sub OnRowChanged(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            ' NoteTestataRowChangedEvent is the field Visual Basic keeps behind the event; it is
            ' Nothing while no handler is attached, and in that case no typed event is built.
            If (Not (Me.NoteTestataRowChangedEvent) Is Nothing) Then
                RaiseEvent NoteTestataRowChanged(Me, New NoteTestataRowChangeEvent(CType(e.Row, NoteTestataRow), e.Action))
            End If
        End Sub

        ''' <summary>
        ''' Follows the same pattern for the changing phase: the typed event is raised while the
        ''' change is still pending, after the base RowChanging handling.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Protected Overrides Sub OnRowChanging(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.NoteTestataRowChangingEvent) Is Nothing) Then
                RaiseEvent NoteTestataRowChanging(Me, New NoteTestataRowChangeEvent(CType(e.Row, NoteTestataRow), e.Action))
            End If
        End Sub

        ''' <summary>
        ''' Raised after a row has been deleted; the row passed on is the deleted row itself, cast
        ''' to NoteTestataRow.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Protected Overrides Sub OnRowDeleted(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.NoteTestataRowDeletedEvent) Is Nothing) Then
                RaiseEvent NoteTestataRowDeleted(Me, New NoteTestataRowChangeEvent(CType(e.Row, NoteTestataRow), e.Action))
            End If
        End Sub

        ''' <summary>
        ''' Passes on the deleting phase before the deletion completes, with the base handling
        ''' first.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Protected Overrides Sub OnRowDeleting(ByVal e As DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.NoteTestataRowDeletingEvent) Is Nothing) Then
                RaiseEvent NoteTestataRowDeleting(Me, New NoteTestataRowChangeEvent(CType(e.Row, NoteTestataRow), e.Action))
            End If
        End Sub

        ''' <summary>
        ''' Takes the row out of the Rows collection through DataRowCollection.Remove, rather than
        ''' marking it as deleted with DataRow.Delete.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Sub RemoveNoteTestataRow(ByVal row As NoteTestataRow)
            Me.Rows.Remove(row)
        End Sub

        ''' <summary>
        ''' Builds the complex type that describes this table in XML schema form. It holds a
        ''' sequence of any-elements from the XML Schema namespace and from the diffgram namespace,
        ''' plus fixed attributes carrying the dataset namespace and the table type name. As a side
        ''' effect it adds the whole Allestimenti schema to xs, but only when no schema already in
        ''' xs under the same target namespace passes the comparison below, so calls with the same
        ''' set do not add it again.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Shared Function GetTypedTableSchema(ByVal xs As XmlSchemaSet) As XmlSchemaComplexType
            Dim type As XmlSchemaComplexType = New XmlSchemaComplexType()
            Dim sequence As XmlSchemaSequence = New XmlSchemaSequence()
            ' A new dataset instance supplies the namespace and the serializable schema; its data
            ' is not used.
            Dim ds As Allestimenti = New Allestimenti()
            ' Allows zero or more elements from the XML Schema namespace, with MaxOccurs set to
            ' Decimal.MaxValue to stand for unbounded. Lax processing validates them only where a
            ' declaration is found.
            Dim any1 As XmlSchemaAny = New XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            ' Requires exactly one element from the diffgram namespace, since MinOccurs is 1 and
            ' MaxOccurs stays at its default of 1.
            Dim any2 As XmlSchemaAny = New XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            ' The namespace attribute is fixed to the dataset's namespace, and tableTypeName below
            ' is fixed to this table's type name.
            Dim attribute1 As XmlSchemaAttribute = New XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As XmlSchemaAttribute = New XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "NoteTestataDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            ' GetSchemaSerializable produces the dataset's schema object, and its TargetNamespace
            ' drives the lookup in xs.
            Dim dsSchema As XmlSchema = ds.GetSchemaSerializable
            ' The comparison is needed only when the set already holds schemas for the dataset's
            ' target namespace; otherwise the schema is added straight away.
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As MemoryStream = New MemoryStream()
                Dim s2 As MemoryStream = New MemoryStream()
                Try
                    Dim schema As XmlSchema = Nothing
                    ' dsSchema is serialized once into s1; each candidate is serialized into s2
                    ' and compared against it.
                    dsSchema.Write(s1)
                    Dim schemas As IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current, XmlSchema)
                        ' s2 is emptied before each candidate so that bytes from an earlier,
                        ' longer schema do not remain.
                        s2.SetLength(0)
                        schema.Write(s2)
                        ' Streams of different lengths cannot match, so the byte loop runs only
                        ' for equal sizes. Both streams are rewound because Write left them at
                        ' their ends.
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0

                            ' Reads one byte from each stream per pass and stops at the end of s1
                            ' or at the first unequal pair. With two 100-byte streams that differ
                            ' at index 40, the loop stops with s1.Position at 41, so the check
                            ' below fails and the next candidate is tried. Two empty streams skip
                            ' the loop with Position and Length both 0.
                            Do While ((s1.Position <> s1.Length) _
                                        AndAlso (s1.ReadByte = s2.ReadByte))


                            Loop
                            ' When s1 has reached its end, the candidate counts as a match and the
                            ' type is returned without adding dsSchema again.
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If

                    Loop
                Finally
                    ' The Finally block closes both streams on every exit, including the early
                    ' Return inside the loop.
                    If (Not (s1) Is Nothing) Then
                        s1.Close()
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close()
                    End If
                End Try
            End If
            ' Reached when xs had no schemas for the namespace, or when none of them matched.
            xs.Add(dsSchema)
            Return type
        End Function
    End Class

    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Partial Public Class AllVenRow
        Inherits DataRow

        ''' <summary>
        ''' A row is built only from a DataRowBuilder supplied by its owning table. The table is
        ''' cast to AllVenDataTable once and cached, so each property can reach its column objects
        ''' directly.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
            Me.tableAllVen = CType(Me.Table, AllVenDataTable)
        End Sub

        ''' <summary>
        ''' The getter casts the stored value to String. A DBNull cell makes CType throw
        ''' InvalidCastException, which is thrown again as StrongTypingException with the Italian
        ''' message saying the column value is DBNull and with the original exception as its inner
        ''' exception. Every accessor in this row that has a Try block follows the same pattern.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property RAGIONESOCIALE() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.RAGIONESOCIALEColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'RAGIONESOCIALE' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                ' The value is written directly to the cell through the cached column object, and
                ' no conversion is done here.
                Me(Me.tableAllVen.RAGIONESOCIALEColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property RECAPITO1() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.RECAPITO1Column), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'RECAPITO1' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.RECAPITO1Column) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property RECAPITO2() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.RECAPITO2Column), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'RECAPITO2' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.RECAPITO2Column) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property TELEFONO1() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.TELEFONO1Column), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'TELEFONO1' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.TELEFONO1Column) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property TELEFONO2() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.TELEFONO2Column), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'TELEFONO2' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.TELEFONO2Column) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property PARTITAIVA() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.PARTITAIVAColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'PARTITAIVA' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.PARTITAIVAColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property CAPSOCIALE() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.CAPSOCIALEColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'CAPSOCIALE' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.CAPSOCIALEColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property CCIAA() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.CCIAAColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'CCIAA' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.CCIAAColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike the accessors with a Try block, this getter has no DBNull handling, so a DBNull
        ''' value surfaces as a plain InvalidCastException from CType. The same holds for
        ''' INTESTATARIO, DATAALLESTIMENTO, CAUSALE, MODALITACONSEGNA, MODALITASPEDIZIONE and
        ''' MODALITAPAGAMENTO.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property NUMEROALLESTIMENTO() As String
            Get
                Return CType(Me(Me.tableAllVen.NUMEROALLESTIMENTOColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableAllVen.NUMEROALLESTIMENTOColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' The value is stored and returned as Integer: CType converts the boxed cell value, and a
        ''' DBNull cell raises InvalidCastException because there is no Try block here.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property DATAALLESTIMENTO() As Integer
            Get
                Return CType(Me(Me.tableAllVen.DATAALLESTIMENTOColumn), Integer)
            End Get
            Set(value As Integer)
                Me(Me.tableAllVen.DATAALLESTIMENTOColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property INTESTATARIO() As String
            Get
                Return CType(Me(Me.tableAllVen.INTESTATARIOColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableAllVen.INTESTATARIOColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' Has the same DBNull handling as RAGIONESOCIALE, so a caller that catches
        ''' StrongTypingException around one guarded property can treat this one the same way.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property RAGCLIESPED() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.RAGCLIESPEDColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'RAGCLIESPED' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.RAGCLIESPEDColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property CLIEPARTITAIVA() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.CLIEPARTITAIVAColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'CLIEPARTITAIVA' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.CLIEPARTITAIVAColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property CODICEFISCALE() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.CODICEFISCALEColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'CODICEFISCALE' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.CODICEFISCALEColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property INDIRIZZO() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.INDIRIZZOColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'INDIRIZZO' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.INDIRIZZOColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property CIVICO() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.CIVICOColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'CIVICO' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.CIVICOColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property LOCALITA() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.LOCALITAColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'LOCALITA' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.LOCALITAColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property PROVINCIA() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.PROVINCIAColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'PROVINCIA' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.PROVINCIAColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property TELEFONO() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.TELEFONOColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'TELEFONO' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.TELEFONOColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property RAGCLIEFATT() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.RAGCLIEFATTColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'RAGCLIEFATT' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.RAGCLIEFATTColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' CAUSALE has no DBNull guard, while DESCCAUS below has one. So on a row where both cells
        ''' are DBNull, reading CAUSALE fails with InvalidCastException, but reading DESCCAUS fails
        ''' with StrongTypingException.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property CAUSALE() As String
            Get
                Return CType(Me(Me.tableAllVen.CAUSALEColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableAllVen.CAUSALEColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property DESCCAUS() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.DESCCAUSColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'DESCCAUS' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.DESCCAUSColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' MODALITACONSEGNA is unguarded, while DESCMODCONS below is guarded, which gives the same
        ''' split in exception types on DBNull as the CAUSALE and DESCCAUS pair.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property MODALITACONSEGNA() As String
            Get
                Return CType(Me(Me.tableAllVen.MODALITACONSEGNAColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableAllVen.MODALITACONSEGNAColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property DESCMODCONS() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.DESCMODCONSColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'DESCMODCONS' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.DESCMODCONSColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' MODALITASPEDIZIONE is unguarded, while DESCMODSPED below is guarded, so the two raise
        ''' different exception types when their cells are DBNull.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property MODALITASPEDIZIONE() As String
            Get
                Return CType(Me(Me.tableAllVen.MODALITASPEDIZIONEColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableAllVen.MODALITASPEDIZIONEColumn) = value
            End Set
        End Property

        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property DESCMODSPED() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.DESCMODSPEDColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'DESCMODSPED' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.DESCMODSPEDColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' MODALITAPAGAMENTO is unguarded, while DESCMODPAG below is guarded, so the two raise
        ''' different exception types on DBNull.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property MODALITAPAGAMENTO() As String
            Get
                Return CType(Me(Me.tableAllVen.MODALITAPAGAMENTOColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableAllVen.MODALITAPAGAMENTOColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' Like the other guarded accessors, this one offers no fallback value. A caller that can
        ''' meet DBNull here must first check the cell, for example with DataRow.IsNull on the
        ''' table's DESCMODPAGColumn.
        ''' </summary>
        <DebuggerNonUserCodeAttribute(), _
         GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
        Public Property DESCMODPAG() As String
            Get
                Try
                    Return CType(Me(Me.tableAllVen.DESCMODPAGColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("Il valore della colonna 'DESCMODPAG' nella tabella 'AllVen' è DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.tableAllVen.DESCMODPAGColumn) = value
            End Set
        End Property

    End Class

End Class
