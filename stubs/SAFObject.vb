' Stand-in for the host's data object (Mellaria.SAF.SAFTypeLibNET): the rows of a type or of an SQL
' text, read at once from the SQLite database; a new or changed row is written back by Update.
Imports Mono.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Class SAFObject
        Implements ISAFObject, ISAFFields

        Private ReadOnly mConnect As SAFConnect
        Private ReadOnly mType As String
        Private mFilter As String
        Private mOrder As String
        Private mNames As New List(Of String)
        Private mTypes As New List(Of String)
        Private mRows As New List(Of Object())
        Private mPos As Integer
        Private mChanged As Dictionary(Of String, Object)
        Private mAdding As Boolean
        Private mValid As Boolean = True
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)

        Public Sub New(Connect As SAFConnect, Type As String, Optional Cmd As SqliteCommand = Nothing, Optional Filter As String = "", Optional Order As String = "")
            mConnect = Connect
            mType = Type
            mFilter = Filter
            mOrder = Order
            If Cmd Is Nothing Then
                Load()
            Else
                Load(Cmd)
            End If
        End Sub

        ''' <summary>Reads the type's rows with the filter and order.</summary>
        Private Sub Load()
            Dim sql As String = "select * from " & mType
            If Trim(mFilter) <> "" Then sql &= " where " & mFilter
            If Trim(mOrder) <> "" Then sql &= " order by " & mOrder
            Load(mConnect.Command(Global.Mellaria.SAF.SAFTypeLibNET.SAFConnect.ToSQLite(sql)))
        End Sub

        Private Sub Load(Cmd As SqliteCommand)
            Using Cmd
                Using reader As SqliteDataReader = Cmd.ExecuteReader()
                    mNames = New List(Of String)
                    mTypes = New List(Of String)
                    For i As Integer = 0 To reader.FieldCount - 1
                        mNames.Add(reader.GetName(i))
                        mTypes.Add(LCase(reader.GetDataTypeName(i)))
                    Next
                    mRows = New List(Of Object())
                    Do While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        For i As Integer = 0 To reader.FieldCount - 1
                            row(i) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
                        Next
                        mRows.Add(row)
                    Loop
                End Using
            End Using
            mPos = 0
            mChanged = Nothing
            mAdding = False
        End Sub

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mPos >= mRows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return mRows.Count = 0
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        Public Sub NextRec() Implements ISAFObject.NextRec
            If mPos < mRows.Count Then mPos += 1
        End Sub

        Private Function IndexOf(Name As String) As Integer
            Return mNames.FindIndex(Function(n) String.Equals(n, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Reads the current row: NULL and a read at EOF give Nothing; "Link.Field" reads through the row's IDLink.</summary>
        Default Public Property Field(Name As String) As Object Implements ISAFObject.Field
            Get
                Dim value As Object = Nothing
                If mChanged IsNot Nothing AndAlso mChanged.TryGetValue(Name, value) Then Return value
                Dim i As Integer = IndexOf(Name)
                If i < 0 Then
                    Dim dot As Integer = InStr(Name, ".")
                    If dot > 0 AndAlso IndexOf("ID" & Left(Name, dot - 1)) >= 0 Then Return LinkedField(Left(Name, dot - 1), Mid(Name, dot + 1))
                    Throw New ArgumentException("Field " & Name & " doesn't exist in " & mType)
                End If
                If mAdding OrElse EOF Then Return Nothing
                Return mRows(mPos)(i)
            End Get
            Set(value As Object)
                If IndexOf(Name) < 0 Then Throw New ArgumentException("Field " & Name & " doesn't exist in " & mType)
                If mChanged Is Nothing Then mChanged = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                mChanged(Name) = value
            End Set
        End Property

        ''' <summary>A field of the record that the link's ID points at; an account link reads BRAccount.</summary>
        Private Function LinkedField(Link As String, Name As String) As Object
            Dim table As String = If(mConnect.TableExists(Link), Link, If(Link.EndsWith("Account"), "BRAccount", Link))
            Dim rs As New SAFObject(mConnect, "", mConnect.Command("select * from " & table & " where ID=@p0", Field("ID" & Link)))
            Return rs(Name)
        End Function

        Public Sub let_Field(Name As String, Value As Object) Implements ISAFObject.let_Field
            Field(Name) = Value
        End Sub

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return Me
            End Get
        End Property

        Public Function Exists(Name As String) As Boolean Implements ISAFFields.Exists
            Return IndexOf(Name) >= 0
        End Function

        Public ReadOnly Property Item(Name As String) As ISAFField Implements ISAFFields.Item
            Get
                Dim i As Integer = IndexOf(Name)
                If i < 0 Then Throw New ArgumentException("Field " & Name & " doesn't exist in " & mType)
                Return New SAFField(mTypes(i))
            End Get
        End Property

        Public Sub AddNew() Implements ISAFObject.AddNew
            mAdding = True
            mChanged = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        End Sub

        ''' <summary>Inserts the new row (a document into GDocument and its L_ table) or writes the changed fields, then reloads the row.</summary>
        Public Sub Update() Implements ISAFObject.Update
            If mChanged Is Nothing Then Return
            Dim id As Object = Nothing
            Dim linkTable As String = "L_" & mType
            Dim isDocument As Boolean = mConnect.TableExists(linkTable)
            Try
                Dim mainTable As String = If(isDocument, "GDocument", mType)
                If mAdding Then
                    If isDocument Then mChanged("RefType") = mType
                    Write(mainTable, Nothing)
                    id = New SAFObject(mConnect, "", mConnect.Command("select last_insert_rowid() as ID")).Field("ID")
                    If isDocument Then
                        If Trim(CStr(If(Field("DocNo"), ""))) = "" Then mConnect.Run("update GDocument set DocNo=@p0 where ID=@p0", id)
                        mChanged("IDRef") = id
                        Write(linkTable, Nothing)
                    End If
                Else
                    id = mRows(mPos)(IndexOf("ID"))
                    Write(mainTable, id)
                    If isDocument Then Write(linkTable, id)
                End If
                mFilter = "ID=" & CStr(id)
                Load()
                mValid = True
            Catch ex As SqliteException
                mValid = False
                mAttributes(ISAFObjectAttributeEnum.safAttribValidationError) = ex.Message
                If id IsNot Nothing AndAlso mAdding AndAlso isDocument Then mConnect.Run("delete from GDocument where ID=@p0", id)
            End Try
        End Sub

        ''' <summary>Writes the changed fields that the table has: an insert when ID is Nothing.</summary>
        Private Sub Write(Table As String, ID As Object)
            Dim columns As New List(Of String)
            Dim names As New SAFObject(mConnect, "", mConnect.Command("select name from pragma_table_info(@p0)", Table))
            Do While Not names.EOF
                If mChanged.ContainsKey(names("name")) AndAlso (ID Is Nothing OrElse names("name") <> "IDRef") Then columns.Add(names("name"))
                names.NextRec()
            Loop
            If columns.Count = 0 Then
                If ID Is Nothing Then mConnect.Run("insert into " & Table & " default values")
                Return
            End If
            Dim values As Object() = columns.Select(Function(c) mChanged(c)).Concat(New Object() {ID}).ToArray()
            If ID Is Nothing Then
                mConnect.Run("insert into " & Table & " (" & String.Join(", ", columns) & ") values (" & String.Join(", ", columns.Select(Function(c, i) "@p" & i).ToArray()) & ")", values)
            Else
                mConnect.Run("update " & Table & " set " & String.Join(", ", columns.Select(Function(c, i) c & "=@p" & i).ToArray()) & " where " & If(Table.StartsWith("L_"), "IDRef", "ID") & "=@p" & columns.Count, values)
            End If
        End Sub

        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Return mValid
            End Get
        End Property

        Public Sub Init() Implements ISAFObject.Init
            mPos = 0
        End Sub

        ''' <summary>AfterUpdate sets Amount and TaxAmount to the rows' sums and TotalAmount to both plus ApproxDifference;
        ''' MakeReport of a VPIBalance record fills its balance: a VPIBalanceDoc for each other open sales invoice of the
        ''' partner of the invoice in SDInvoiceIDs, with its amount and what incoming vouchers paid on it, and a VPIBalanceRow
        ''' for that invoice when there is one; the rest do nothing.</summary>
        Public Function Execute(Name As String, Params As ISAFParams, Flags As Integer) As Object Implements ISAFObject.Execute
            If Name = "AfterUpdate" AndAlso Not EOF Then
                Dim rows As String = If(mType = "GDDPurchase", "GDDraftRow where IDGDDraft", mType & "Row where ID" & mType)
                mConnect.Run("update GDocument set Amount=(select ifnull(sum(Amount),0) from " & rows & "=@p0), TaxAmount=(select ifnull(sum(TaxAmount),0) from " & rows & "=@p0) where ID=@p0", Field("ID"))
                mConnect.Run("update GDocument set TotalAmount=ifnull(ApproxDifference,0)+Amount+TaxAmount where ID=@p0", Field("ID"))
                mFilter = "ID=" & CStr(Field("ID"))
                Load()
            ElseIf Name = "MakeReport" AndAlso mType = "VPIBalance" AndAlso Not EOF Then
                mConnect.Run("insert into VPIBalanceDoc (IDVPIBalance, IDSDInvoice, IDGDocument, SYS_FLAGS, DocName, DocState, AmountBase, VAmountBase) select * from " &
                             "(select @p0, I.ID, D.ID, 0, 'SDInvoice', '', D.TotalAmountBase as A, (select ifnull(sum(R.AmountBase),0) from VDVoucherRow R join L_VDVoucher L on L.IDRef=R.IDVDVoucher where L.IsOutgo=0 and R.IDSourceDoc=D.ID) as VA " &
                             "from GDocument I join GDocument D on D.IDPartner=I.IDPartner and D.RefType='SDInvoice' and D.ID<>I.ID where I.ID=@p1) where A<>VA", Field("ID"), Field("SDInvoiceIDs"))
                mConnect.Run("insert into VPIBalanceRow (IDVPIBalance, IDGRCompany, IDSDInvoice, IDGDocument) select @p0, IDPartner, ID, ID from GDocument where ID=@p1 and exists(select * from VPIBalanceDoc where IDVPIBalance=@p0)", Field("ID"), Field("SDInvoiceIDs"))
            End If
            Return Nothing
        End Function

        Public Property Attributes(Attribute As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Dim value As Object = Nothing
                mAttributes.TryGetValue(Attribute, value)
                Return value
            End Get
            Set(value As Object)
                mAttributes(Attribute) = value
            End Set
        End Property

        Public Property Filter As String Implements ISAFObject.Filter
            Get
                Return mFilter
            End Get
            Set(value As String)
                mFilter = value
            End Set
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return mType
            End Get
        End Property

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mConnect
            End Get
        End Property

    End Class

    ''' <summary>A field's type, from its declared type in the schema.</summary>
    Public Class SAFField
        Implements ISAFField

        Private ReadOnly mDeclared As String

        Public Sub New(Declared As String)
            mDeclared = Declared
        End Sub

        Public ReadOnly Property FType As SAFDataType Implements ISAFField.FType
            Get
                If mDeclared.Contains("date") Then Return SAFDataType.safDate
                If mDeclared.Contains("int") Then Return SAFDataType.safInt
                If mDeclared.Contains("float") OrElse mDeclared.Contains("real") Then Return SAFDataType.safFloat
                If mDeclared.Contains("money") Then Return SAFDataType.safCurrency
                Return SAFDataType.safString
            End Get
        End Property

    End Class

End Namespace
