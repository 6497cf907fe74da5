Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBSFRW.FRW.TTSeqCreator
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.THEMEPROCBSGEN

''' <summary>The framework rules the screens rest on: queue refusals, transactions, the message envelope, sequences.</summary>
Public Class FrameworkTests
    Implements IClassFixture(Of FreshDatabase)

    ''' <summary>
    ''' A single DAComCon is shared by the methods of an instance. Connections are keyed by name,
    ''' and every test uses its own key (Q, T, S).
    ''' </summary>
    Private ReadOnly txn As New DAComCon

    Private Function Open(ByVal key As String) As String
        ' This registers a connection under the key, using the configured connection string.
        txn.FuncCreateConnection(key, New CBS_Config().GetCnStr())
        Return key
    End Function

    <Fact> Public Sub QueueRefusesOtherBranchAndMissingChange()
        Dim key As String = Open("Q")
        ' Try/Finally makes sure the keyed connection is closed even when an assertion fails.
        Try
            Dim una As New TTUnAuthorized
            ' Approving before anything is queued for M1/K1 returns "4".
            Assert.Equal("4", una.FnApprove(key, "M1", "K1", "BR1", "CHECKER", "2026-12-15")(0))
            una.FnInsertUnAuth(key, "M1", "K1", "BR1", "", "MAKER", "2026-12-15", "<DETAIL/>")
            ' The change was queued for BR1, so fetching it from BR2 is refused with "6", while
            ' BR1 gets "-1".
            Assert.Equal("6", una.FnFetchFrmUnAuth(key, "M1", "K1", "BR2")(0))
            Assert.Equal("-1", una.FnFetchFrmUnAuth(key, "M1", "K1", "BR1")(0))
            Assert.Equal("0", una.FnChkApprv(key, "M1")(0))
        Finally
            txn.FuncCloseConnection(key)
        End Try
    End Sub

    <Fact> Public Sub ClosingRollsBackAnOpenTransaction()
        Dim key As String = Open("T")
        txn.FuncBeginTransaction(key, DAComCon.UdtTransactionLevel.ReadCommitted)
        txn.FnExecNonQuery(key, "INSERT INTO FRW_tMenuMst (MnuID) VALUES ('GONE')")
        ' The connection is closed with the transaction still open, without a commit.
        txn.FuncCloseConnection(key)
        ' Once the key is closed, both a rollback and a second close return False.
        Assert.False(txn.FuncRollbackTransaction(key))
        Assert.False(txn.FuncCloseConnection(key))
        ' The uncommitted insert is gone.
        Assert.Null(Scalar("SELECT MnuID FROM FRW_tMenuMst WHERE MnuID='GONE'"))
    End Sub

    <Fact> Public Sub RequestRoundTripKeepsEventsTablesAndMessages()
        Dim xml As New clsXMLMessage, coln() As Collection = Nothing, ds As DataSet = Nothing, err As String = Nothing
        xml.FuncGetXMLString("<DETAIL><EVENTVAR><evBrId>B1</evBrId></EVENTVAR><T><A>1</A></T><G/></DETAIL>", coln, ds, err)
        Assert.Equal("B1", New clsTHEMEPROCBSGEN().FnRtnEntColValue(coln, "EVBRID"))
        ' The parameters "x|y" are joined with "|-|", and the assertion below shows the
        ' description "x-y".
        err = xml.FuncAppendMessage(err, "P001", "PROCESS", clsXMLMessage.FnAssgnMsgParam("x|y", "|-|"))
        Dim reply As String = xml.FuncSetXMLString(coln, ds, xml.FuncAppendMessage(err, "E001", "ERROR", "e"))
        ' The reply is parsed again, so the messages, the event values and the tables must all
        ' survive the round trip.
        xml.FuncGetXMLString(reply, coln, ds, err)
        Assert.Equal({"P001", "E001"}, Codes(err))
        Assert.Contains("<MSGDESC>x-y</MSGDESC>", err)
        ' The empty element G comes back as a table with no rows.
        Assert.Equal(0, ds.Tables("G").Rows.Count)
        Assert.Equal("1", ds.Tables("T").Rows(0)("A"))
    End Sub

    <Fact> Public Sub SequenceGivesTheNextFreeNumberWhenTheProposalIsTaken()
        Dim key As String = Open("S")
        Try
            Dim seq As New DAComCon_SeqCreator
            Dim proposed As String = Value(seq.GetNextValue(key, "X", "B"), "Table.Value")
            ' Setting the proposed value while it is still free reports Changed "0".
            Assert.Equal("0", Value(seq.SetNextValue(key, proposed, "X", "", "B"), "Table.Changed"))
            ' The same proposal is now taken, so the call reports Changed "1" and gives the next
            ' number instead. For example, a proposal of 5 gives 6.
            Dim again As String = seq.SetNextValue(key, proposed, "X", "", "B")
            Assert.Equal("1", Value(again, "Table.Changed"))
            Assert.Equal(CStr(CInt(proposed) + 1), Value(again, "Table.Value"))
        Finally
            txn.FuncCloseConnection(key)
        End Try
    End Sub
End Class
