Imports THEMEPROCBSFRW.FRW.TTXMLMessage

Namespace BL_ARC

    ''' <summary>
    ''' Business rules of the ARC decree screen: the key of a filed account, the decree dates and
    ''' the execution petition (EP) entries.
    ''' </summary>
    Public Class BL_ARCDecreeDetails

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private objXMLMsg As New clsXMLMessage
        Private objTdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip

        ''' <summary>
        ''' "0" and ERRMSG when the branch, product or account does not exist; "-1" and ERRMSG
        ''' (V274) when the account has no ARC filing; "1" when it has one.
        ''' </summary>
        Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal strXml As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim strLang As String = FnLang(strXml)
            Dim objChk As New clsBL_ARCFiling With {.ScrXmlCaption = ScrXmlCaption}
            Dim StrRet() As String = Nothing
            For Each objCheck In {New With {.What = 1, .Value = strBrID}, New With {.What = 2, .Value = strPrdID}, New With {.What = 3, .Value = strAcctID}}
                StrRet = objChk.FnChk_BrdPrdAcct(strUnqID, strBrID, strPrdID, objCheck.Value, clsXMLMessage.EMPTYERRMSG, strLang, objCheck.What)
                If StrRet(0) = "0" Then Return StrRet
            Next
            StrRet = objChk.FnChkARCAcctID(strUnqID, strBrID, strPrdID, strAcctID, clsXMLMessage.EMPTYERRMSG, strLang, "M")
            Return New String() {If(StrRet(0) = "-1", "1", "-1"), StrRet(1)}
        End Function

        ''' <summary>
        ''' "-1" when the decree date is neither after the business date nor before the ARC date;
        ''' else "0" and V005.
        ''' </summary>
        Public Function FnValDate(ByVal strBusnDt As String, ByVal strDecreeDt As String, ByVal strARCDt As String, ByVal strXml As String) As String()
            If CDate(strDecreeDt) > CDate(strBusnDt) Then Return FnV005(strXml, "BusnsDt|DecreeDt")
            If CDate(strDecreeDt) < CDate(strARCDt) Then Return FnV005(strXml, "DecreeDt|ARCDt")
            Return New String() {"-1", clsXMLMessage.EMPTYERRMSG}
        End Function

        ''' <summary>
        ''' The EP entries of the screen XML: "7" and V305 when only one of EP number and EP date is
        ''' given; "0" and V005 when the EP date is before the decree date; "1" when the decree date is
        ''' before the ARC date; else "-1".
        ''' </summary>
        Public Function FnEPFValDate(ByVal strEPNo As String, ByVal strEPDt As String, ByVal strEPStatus As String, ByVal strXml As String) As String()
            If (strEPNo = "") <> (strEPDt = "") Then
                Return New String() {"7", FnAppendMsg("", "V305", "VALIDATION", FnLang(strXml))}
            End If
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(strXml, Nothing, ds, "", ScrXmlSchema)
            Dim dr As DataRow = ds.Tables("ARC_tFileDetl").Rows(0)
            If strEPDt <> "" AndAlso CDate(strEPDt) < CDate(dr("DecreeDt")) Then Return FnV005(strXml, "EPDt|DecreeDt")
            If CDate(dr("DecreeDt")) < CDate(dr("ARCDt")) Then Return New String() {"1", clsXMLMessage.EMPTYERRMSG}
            Return New String() {"-1", clsXMLMessage.EMPTYERRMSG}
        End Function

        ' "0" and V005 naming the two fields of strFields ("field|field").
        Private Function FnV005(ByVal strXml As String, ByVal strFields As String) As String()
            Dim strParams As String = String.Join("|", strFields.Split("|"c).Select(Function(f) clsXMLMessage.FnReadCaption(ScrXmlCaption, "ARC_tFileDetl", f)))
            Dim strText As String = clsXMLMessage.FnAssgnMsgParam(strParams, objTdll.FNReadResource("V005", FnLang(strXml)))
            Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V005", "VALIDATION", strText, "")}
        End Function

        Private Function FnLang(ByVal strXml As String) As String
            Dim ColnEntVar() As Collection = Nothing
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, Nothing, "")
            Return New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        End Function

    End Class

End Namespace
