' Keeps a table of bank balance snapshots and answers balance queries from it, wrapped as a
' COM-visible ISAFObject. ComputeBalance writes one snapshot row per bank account and currency,
' holding debit and credit sums of VDBank documents since the previous snapshot. GetBalance adds
' up every snapshot row before a date and then the documents after the latest snapshot. All other
' ISAFObject members forward to an inner object, mData, which the SAFConnect setter creates and
' gives its field layout through InitFields. SAFConnect must therefore be set before any other
' member is used. Execute dispatches the three table operations by name.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

<ComVisible(True), ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ISAFObject))>
<ProgId("VBalanceBank_NET.VBalanceBank")>
Public Class VBalanceBank
    Implements ISAFObject

    ''' <summary>
    ''' Runs the SQL statements and transactions; its Parent creates the recordsets and parameter
    ''' sets used here.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the fields, query and current record; it is created once, on
    ''' the first SAFConnect assignment.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject

    ''' <summary>
    ''' Filled by IsValid when mData reports a problem, and returned by Attributes(SAFAError).
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Callers must supply numeric BalanceBase and BalanceRef values, because both are added to.
    ''' CurBalance True also needs a numeric Balance. If any step raises, control jumps to
    ''' Err_Handler and the function returns Nothing instead of True.
    ''' </summary>
    Public Function GetBalance(ByRef Params As SAFParamsTypeLib.ISAFParams)

        Dim SQL As String
        Dim rs As ISAFObject, mrs As ISAFObject
        Dim PrevBalanceDate As DateTime
        Dim firstTime As Boolean

        On Error GoTo Err_Handler

        ' Sums every snapshot row dated before Date. Each snapshot row covers the span since the
        ' one before it, so the sum is the running total. With snapshots on the 10th and 20th and
        ' a Date of the 25th, both rows are summed and DDate is the 20th. With CurBalance, the
        ' query keeps only the requested currency, so at most one group comes back.
        SQL = "SELECT Max(DocDate) AS DDate, IDGRCurrency, sum(DebitFlow) AS D, sum(DebitFlowBase) AS DBase, sum(DebitFlowRef) AS DRef, sum(CreditFlow) AS C, sum(CreditFlowBase) AS CBase, sum(CreditFlowRef) AS CRef FROM VBalanceBank WHERE IDGRBankAccount=" & CLng(ParamsValue(Params, "IDGRBankAccount")) & " AND DocDate<" & SQLDate(ParamsValue(Params, "Date")) & If(CBool(ParamsValue(Params, "CurBalance")), " AND IDGRCurrency=" & CLng(ParamsValue(Params, "IDGRCurrency")), "") & " GROUP BY IDGRCurrency"

        mrs = mSAFConnect.Parent.InitObject(SQL, "", "", "", SAFRecordSetType.SAFForwardOnly)
        firstTime = True
        Do While Not mrs.EOF
            ' PrevBalanceDate starts at the DateTime default (1 Jan 0001). With no snapshot rows, the
            ' second query therefore takes all documents before Date. With rows, it is the latest
            ' snapshot date across all currencies.
            If PrevBalanceDate < CDate(mrs.Field("DDate")) Then
                PrevBalanceDate = CDate(mrs.Field("DDate"))
            End If

            ' With only one group, Balance is simply set from that group's debit minus credit.
            If ParamsValue(Params, "CurBalance") Then
                ParamsValue(Params, "Balance") = CDec(mrs.Field("D")) - CDec(mrs.Field("C"))
            Else
                ' Balance keeps a value only when the first group has the requested currency. Any
                ' later group resets it to DBNull. So with groups for currencies 1 and 2 and
                ' IDGRCurrency = 1, the first row sets Balance and the second row clears it.
                If CInt(mrs.Field("IDGRCurrency")) = CInt(ParamsValue(Params, "IDGRCurrency")) And firstTime Then
                    ParamsValue(Params, "Balance") = CDec(mrs.Field("D")) - CDec(mrs.Field("C"))
                Else
                    ParamsValue(Params, "Balance") = DBNull.Value
                End If
            End If

            ' The base and reference amounts are summed across all currencies returned, on top of
            ' the values the caller passed in.
            ParamsValue(Params, "BalanceBase") = CDec(ParamsValue(Params, "BalanceBase")) + CDec(mrs.Field("DBase")) - CDec(mrs.Field("CBase"))
            ParamsValue(Params, "BalanceRef") = CDec(ParamsValue(Params, "BalanceRef")) + CDec(mrs.Field("DRef")) - CDec(mrs.Field("CRef"))

            mrs.NextRec()
            firstTime = False
        Loop

        ' When the latest snapshot already falls on or after Date, nothing newer than it is
        ' needed. In the example above, the 20th is before the 25th, so documents from the 21st to
        ' the 24th are added.
        If PrevBalanceDate < CDate(ParamsValue(Params, "Date")) Then
            ' Documents with DocState 'H' or 'P' are skipped, and a Null state counts. IsOutGo = 1
            ' counts as credit and 0 as debit, with Null amounts as 0. These are the same rules
            ' ComputeBalance uses when it writes snapshots, so the two parts add up consistently.
            ' Both date bounds are strict.
            SQL = "SELECT IDGRCurrency, sum(case when IsOutGo=1 Or TotalAmount Is Null then 0 else TotalAmount end) AS D, sum(case when IsOutGo=1 Or TotalAmountBase Is Null then 0 else TotalAmountBase end) AS DBase, sum(case when IsOutGo=1 Or TotalAmountRef Is Null then 0 else TotalAmountRef end) AS DRef, sum(case when IsOutGo=0 Or TotalAmount Is Null then 0 else TotalAmount end) AS C, sum(case when IsOutGo=0 Or TotalAmountBase Is Null then 0 else TotalAmountBase end) AS CBase, sum(case when IsOutGo=0 Or TotalAmountRef Is Null then 0 else TotalAmountRef end) AS CRef FROM VDBank WHERE (DocState <> 'H' AND DocState <> 'P' OR DocState Is Null) AND DocDate>" & SQLDate(PrevBalanceDate) & " AND DocDate<" & SQLDate(ParamsValue(Params, "Date")) & " AND IDOwnerBAcc=" & CLng(ParamsValue(Params, "IDGRBankAccount")) & If(CBool(ParamsValue(Params, "CurBalance")), " AND IDGRCurrency=" & CLng(ParamsValue(Params, "IDGRCurrency")), "") & " GROUP BY IDGRCurrency"

            rs = mSAFConnect.Parent.InitObject(SQL, "", "", "", SAFRecordSetType.SAFForwardOnly)
            firstTime = True
            Do While Not rs.EOF
                If ParamsValue(Params, "CurBalance") Then
                    ParamsValue(Params, "Balance") = CDec(ParamsValue(Params, "Balance")) + CDec(rs.Field("D")) - CDec(rs.Field("C"))
                Else
                    ' Adds to Balance only if the first step left a value. A DBNull from a
                    ' currency mismatch stays DBNull, because any non-matching or later row also
                    ' sets DBNull.
                    If CInt(rs.Field("IDGRCurrency")) = CInt(ParamsValue(Params, "IDGRCurrency")) And firstTime And Not IsDBNull(ParamsValue(Params, "Balance")) Then
                        ParamsValue(Params, "Balance") = CDec(ParamsValue(Params, "Balance")) + CDec(rs.Field("D")) - CDec(rs.Field("C"))
                    Else
                        ParamsValue(Params, "Balance") = DBNull.Value
                    End If
                End If

                ParamsValue(Params, "BalanceBase") = CDec(ParamsValue(Params, "BalanceBase")) + CDec(rs.Field("DBase")) - CDec(rs.Field("CBase"))
                ParamsValue(Params, "BalanceRef") = CDec(ParamsValue(Params, "BalanceRef")) + CDec(rs.Field("DRef")) - CDec(rs.Field("CRef"))

                rs.NextRec()
                firstTime = False
            Loop

        End If

        GetBalance = True
        Exit Function

Err_Handler:
    End Function

    ''' <summary>
    ''' The Date passed in is changed in Params and stays moved back one day for the caller. So a
    ''' Date of the 10th stores a snapshot dated the 9th that includes documents of the 9th.
    ''' GetBalance for the 10th then picks up that snapshot through its DocDate &lt; Date filter.
    ''' </summary>
    Public Function ComputeBalance(ByRef Params As SAFParamsTypeLib.ISAFParams)
        Dim rs As ISAFObject
        Dim PrevDateWhere As String

        On Error GoTo Err_Handler
        ParamsValue(Params, "Date") = CDate(ParamsValue(Params, "Date")).AddDays(-1)

        ' Looks for the most recent snapshot strictly before the new snapshot date, so the new row
        ' covers only the documents after it.
        rs = mSAFConnect.Parent.InitObject("SELECT max(DocDate) AS D FROM VBalanceBank WHERE DocDate < " & SQLDate(CDate(ParamsValue(Params, "Date"))), "", "", "", SAFRecordSetType.SAFForwardOnly)
        ' When the returned maximum equals 30 Dec 1899, the OLE Automation zero date, the new
        ' snapshot takes every document up to Date. Otherwise it takes only the documents after
        ' that earlier snapshot.
        If CDate(rs.Field("D")) = #12/30/1899# Then
            PrevDateWhere = "DocDate <= " & SQLDate(CDate(ParamsValue(Params, "Date")))
        Else
            PrevDateWhere = "(DocDate > " & SQLDate(CDate(rs.Field("D"))) & " AND DocDate <= " & SQLDate(CDate(ParamsValue(Params, "Date"))) & ")"
        End If

        With mSAFConnect
            .BeginTrans(SAFTransactionType.SAFWithLock)
            ' Removes the snapshot for Date and every later one, inside the same locked
            ' transaction as the insert. A later snapshot would otherwise double count the span
            ' now covered, because GetBalance sums all rows.
            .ExecuteSQL("DELETE FROM VBalanceBank WHERE DocDate >= " & SQLDate(CDate(ParamsValue(Params, "Date"))))
            ' Writes one row per account and currency, with the same state filter and debit/credit
            ' split that GetBalance applies to live documents.
            .ExecuteSQL("INSERT INTO VBalanceBank (DocDate, IDGRBankAccount, IDGRCurrency, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef) SELECT " & SQLDate(ParamsValue(Params, "Date")) & ", IDOwnerBAcc, IDGRCurrency, sum(case when IsOutGo=1 Or TotalAmount Is Null then 0 else TotalAmount end), sum(case when IsOutGo=1 Or TotalAmountBase Is Null then 0 else TotalAmountBase end), sum(case when IsOutGo=1 Or TotalAmountRef Is Null then 0 else TotalAmountRef end), sum(case when IsOutGo=0 Or TotalAmount Is Null then 0 else TotalAmount end), sum(case when IsOutGo=0 Or TotalAmountBase Is Null then 0 else TotalAmountBase end), sum(case when IsOutGo=0 Or TotalAmountRef Is Null then 0 else TotalAmountRef end) FROM VDBank WHERE (DocState <> 'H' AND DocState <> 'P' OR DocState Is Null) AND " & PrevDateWhere & " GROUP BY IDOwnerBAcc, IDGRCurrency")
            .CommitTrans()
        End With

        ComputeBalance = True
        Exit Function

' A failure in the delete or insert undoes both statements, so the table never ends up with
' snapshots removed but not replaced.
Err_Handler:
        mSAFConnect.Rollback()

    End Function
    ''' <summary>
    ''' Runs the inner object's structure update first. Only for the Update_Table action are rows
    ''' without a currency, Null or 0, then deleted from the table named by SAFType. With Option
    ''' Compare Text, that action name is matched without regard to case.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef Params As SAFParamsTypeLib.ISAFParams)
        mData.Execute("UpdateTableStruc", Params)
        If CStr(ParamsValue(Params, "Action")) = "Update_Table" Then
            mSAFConnect.ExecuteSQL("DELETE FROM " & SAFType & " WHERE IDGRCurrency IS NULL OR IDGRCurrency=0")
        End If
    End Function


    ''' <summary>
    ''' Entry point for the named operations. When no parameters are given, a fresh set is made, and
    ''' a non-zero pID is stored as ID. Names other than the three handled here go to mData.
    ''' </summary>
    Private Function Execute(name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        ' Option Compare Text makes this Select Case ignore case, so "getbalance" also reaches
        ' GetBalance.
        Select Case name
            Case "ComputeBalance"
                Return ComputeBalance(params)
            Case "GetBalance"
                Return GetBalance(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function
    ''' <summary>
    ''' Rebuilds the field layout of mData from scratch and runs once, from the SAFConnect setter.
    ''' The fields match the columns that ComputeBalance inserts, plus ID and SYS_FLAGS.
    ''' </summary>
    Private Sub InitFields()
        Dim f As ISAFField
        With mData.Fields
            .Clear()
            f = .newField
            With f
                .Name = "ID"
                .FType = SAFDataType.SAFID
                .Attributes(ISAFFieldAttributeEnum.SAFFAClusteredIndex) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFAMust) = True
                .IndexType = IndexTypeEnum.IndIDX_UNIQUE
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLongInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFAMust) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "DOCDATE"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFFANullable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "DEBITFLOW"
                .FType = SAFDataType.SAFDouble
                .Attributes(ISAFFieldAttributeEnum.SAFFANullable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "DEBITFLOWBASE"
                .FType = SAFDataType.SAFDouble
                .Attributes(ISAFFieldAttributeEnum.SAFFANullable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "DEBITFLOWREF"
                .FType = SAFDataType.SAFDouble
                .Attributes(ISAFFieldAttributeEnum.SAFFANullable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "CREDITFLOW"
                .FType = SAFDataType.SAFDouble
                .Attributes(ISAFFieldAttributeEnum.SAFFANullable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "CREDITFLOWBASE"
                .FType = SAFDataType.SAFDouble
                .Attributes(ISAFFieldAttributeEnum.SAFFANullable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "CREDITFLOWREF"
                .FType = SAFDataType.SAFDouble
                .Attributes(ISAFFieldAttributeEnum.SAFFANullable) = True
            End With
            .Add(f)

            ' The two required ID columns are the keys that ComputeBalance groups by and that
            ' GetBalance filters on.
            f = .newField
            With f
                .Name = "IDGRCURRENCY"
                .FType = SAFDataType.SAFID
                .Attributes(ISAFFieldAttributeEnum.SAFFAMust) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFAIndexed) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGRBANKACCOUNT"
                .FType = SAFDataType.SAFID
                .Attributes(ISAFFieldAttributeEnum.SAFFAMust) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFAIndexed) = True
                .IndexType = IndexTypeEnum.IndIDX_MULTIPLE
            End With
            .Add(f)

            ' Link fields resolve the stored IDGRCURRENCY and IDGRBANKACCOUNT values to related
            ' objects through the ID=<?> query. They are not columns that ComputeBalance writes.
            f = .newField
            With f
                .Name = "GRCURRENCY"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = LinkAttributeEnum.LAObjectTarget
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCURRENCY"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GRBANKACCOUNT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRBANKACCOUNT"
                .LinkAttributes = LinkAttributeEnum.LAObjectTarget
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRBANKACCOUNT"
                End With
            End With
            .Add(f)
        End With

        mData.Query = "SELECT * FROM VBALANCEBANK"
    End Sub

    Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            SAFType = "VBalanceBank"
        End Get
    End Property
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function
    Private Function Update() As Boolean Implements ISAFObject.Update
        Return mData.Update
    End Function
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete
    End Function
    Private Function Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function
    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function
    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function
    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function
    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function
    Private ReadOnly Property Count As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property
    Private Function Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFind_AnyPos) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function
    Private Function ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property
    Private Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Object values other than strings are passed by reference. Other values use let_Field, unless
    ''' the name holds a dot.
    ''' </summary>
    Private Property Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(value As Object)
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name sets a field on a linked object. For "GRCURRENCY.ID", InStr gives
                ' 11, Left takes "GRCURRENCY" and Mid from 12 gives "ID". SAFAAuto and SAFAObserve
                ' are switched on first.
                If InStr(1, pIndex, ".") > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFAAuto Or ISAFObjectAttributeEnum.SAFAObserve, True)
                    Dim i As Integer = InStr(1, pIndex, ".")
                    Dim obj As ISAFObject = mData.Field(Left(pIndex, i - 1))
                    obj.Field(Mid(pIndex, i + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property Order As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(value As String)
            mData.Order = value
        End Set
    End Property
    Private Property Filter As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(value As String)
            mData.Filter = value
        End Set
    End Property
    Private Property Query As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(value As String)
            mData.Query = value
        End Set
    End Property
    Private ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property
    Private ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property
    ''' <summary>
    ''' When mData reports invalid, its error text is kept in mErrorDescription, so a later
    ''' Attributes(SAFAError) call can return it.
    ''' </summary>
    Private ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
        Get
            Dim i As Boolean
            i = mData.IsValid
            If Not i Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFAError))
                Return False
            End If

            If mData.EOF Then
                Return True
            End If

            Return i
        End Get
    End Property
    Private Property Bookmark As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property


    ''' <summary>
    ''' Several attributes are answered here instead of by mData. SAFAIndexes describes the same
    ''' indexes that InitFields declares: ID as clustered and primary, and a non-unique index on
    ''' IDGRBANKACCOUNT.
    ''' </summary>
    Private Property Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.SAFAIndexes
                    Dim p As SAFParamsTypeLib.ISAFParams
                    p = mSAFConnect.Parent.newISAFParams
                    ParamsValue(p, "Clustered") = "ID"
                    ParamsValue(p, "Primary") = "ID"
                    ParamsValue(p, "I_VBalanceBank_IDGRBANKACCOUNT", "Field_1") = "IDGRBANKACCOUNT"
                    Return p
                Case ISAFObjectAttributeEnum.SAFAError
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAFAReadOnly
                    Return False
                Case ISAFObjectAttributeEnum.SAFAChanged
                    Return False
                Case ISAFObjectAttributeEnum.SAFAQueryOptions
                    Return 73
                Case ISAFObjectAttributeEnum.SAFAExecuteQuery
                    Return True
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(value As Object)
            ' Uses the same split as the Field setter: objects other than strings are assigned by
            ' reference, and all other values go through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates mData, links it back to this object and builds its fields.
    ''' Later assignments replace only mSAFConnect, so mData keeps the connection it was given
    ''' first.
    ''' </summary>
    Private Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stored here; it is separate from mData's own Parent, which always points at this
    ''' object.
    ''' </summary>
    Private Property Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
