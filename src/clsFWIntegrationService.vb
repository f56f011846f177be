Imports System.Data
Imports System.Xml
Imports System.Configuration

Public Class clsFWIntegrationService
    ''' <summary>
    ''' Reply document under construction. Its InnerXml is what both public methods return and what
    ''' is saved to the database. IsValidateRequest resets it to Nothing. GenerateResponseXML and
    ''' GenerateDefaultErrorXml then replace it.
    ''' </summary>
    Private xmlDocResponse As New XmlDocument
    Private HostStatusElement As XmlElement
    Private HostResponseCodeElement As XmlElement
    Private ErrorDescriptionElement As XmlElement
    Private NumofBlocksElement As XmlElement

    ''' <summary>
    ''' Current result status. Validation, channel login and the data steps set these fields.
    ''' UpdateHeaderStatusInXMLResponse or GenerateDefaultErrorXml later writes HostStatus,
    ''' HostResponseCode and NumofBlocks into the reply Header.
    ''' </summary>
    Private strHostStatus As String
    Private strHostResponseCode As String
    Private strErrorDescription As String
    Private strNumofBlocks As String
    ''' <summary>
    ''' Declared without a type, so it is an Object. It holds the database request id, taken either
    ''' from a TokenNo with "FAW" removed or from UspCreateRequest, and is used to build the
    ''' returned TokenNo "FAW" &amp; id.
    ''' </summary>
    Private iRequestId = 0

    ''' <summary>
    ''' Set to True only when the last ValidateXML found both Header and Data.
    ''' GenerateDefaultErrorXml then copies strInnerXMLRequestHeader into the error reply so the
    ''' caller's header fields come back.
    ''' </summary>
    Private bValidateXML As Boolean = False
    Private strInnerXMLRequestHeader As String = ""
    Private strModuleId As String = ""
    Private strMachineRef As String = ""
    Private strChannelId As String = ""
    Private strChannelUserId As String = ""
    ''' <summary>
    ''' These fields are filled from the request Header by CheckRequiredXMLTag. The channel values
    ''' go to USPChannelExists and USPChannelLogin, and strMachineRef and strHostUserId are stored
    ''' by CreateFWInboundRequest.
    ''' </summary>
    Private ChannelPwd As String = ""
    Private strHostUserId As String = ""
    Private strChannelType As String = ""
    Private strTxnRefNum As String = ""
    ''' <summary>
    ''' Both this field and the string field below come from the "IsAsynchronousFWIntegration" app
    ''' setting in ProcessRequest. The string form is echoed as IsAsynchronousMode in the reply
    ''' DataHead. Its initial Boolean False becomes the string "False".
    ''' </summary>
    Private bIsAsynchronousRequestFW As Boolean = False
    Private strIsAsynchronousRequestFW As String = False
    ''' <summary>
    ''' True when the request carries a TokenNo, marking it as a follow-up that asks for the result
    ''' of an earlier asynchronous request.
    ''' </summary>
    Private bIsAsynchronousReqForRespFW As Boolean = False

    ''' <summary>
    ''' Public entry point. It returns the reply as an XML string and does not let exceptions
    ''' escape, because the catch turns any failure into an error reply with code 1009.
    ''' </summary>
    Public Function ProcessRequest(ByVal pXML As String) As String
        Try
            Dim ObjDBUpdate As New clsDBUpdate
            Dim xmlDocRequest As New System.Xml.XmlDocument
            xmlDocRequest.XmlResolver = Nothing
            ' The setting text is converted to Boolean, so it must read like "True" or "False". A
            ' missing or unparsable value throws and ends in the catch below.
            bIsAsynchronousRequestFW = ConfigurationManager.AppSettings("IsAsynchronousFWIntegration").ToString
            strIsAsynchronousRequestFW = ConfigurationManager.AppSettings("IsAsynchronousFWIntegration").ToString
            ' IsValidateRequest also clears xmlDocResponse and, on failure, leaves the default
            ' error reply in it for the Else branch to save.
            If IsValidateRequest(pXML) = True Then
                xmlDocRequest.loadXml(pXML)
                ' A TokenNo identifies an earlier asynchronous request. For example, "FAW123"
                ' gives id 123, and this follow-up request XML is stored against that id as type
                ' 3.
                Dim TokenNodes As XmlNodeList = xmlDocRequest.GetElementsByTagName("TokenNo")
                If TokenNodes.Count > 0 Then
                    iRequestId = Replace(TokenNodes(0).InnerText, "FAW", "")
                    ObjDBUpdate.SaveRequestResponseXML(iRequestId, 3, pXML)
                    ' Setting this flag makes CreateFWInboundRequest skip inserting a row and
                    ' makes GenerateResponseXML look up the stored reply instead of running the
                    ' data procedure.
                    bIsAsynchronousReqForRespFW = True
                End If
                'Save request XML And  return Request_Id
                iRequestId = CreateFWInboundRequest(pXML, bIsAsynchronousRequestFW, bIsAsynchronousReqForRespFW)

                ' Only synchronous requests are moved to status 2 with a process time here.
                ' Asynchronous rows keep the status CreateFWInboundRequest gave them.
                If bIsAsynchronousRequestFW = False Then
                    ObjDBUpdate.UpdateRequestStatusByReqId(iRequestId, 2, "Request_ProcessTime")
                End If

                ' GetData returns False when no ServiceId element exists or when building the
                ' reply threw. Either way the reply is replaced by an error reply and the row is
                ' closed.
                If (GetData(xmlDocRequest, bIsAsynchronousRequestFW, bIsAsynchronousReqForRespFW) = True) Then
                    ' There are three outcomes. On an asynchronous first call nothing is saved
                    ' here, because GenerateResponseXML already saved the token reply as type 2.
                    ' On an asynchronous follow-up the reply is saved as type 4. On a synchronous
                    ' call it is saved as type 1 and the row is marked complete with status 3.
                    If bIsAsynchronousRequestFW = True And bIsAsynchronousReqForRespFW = False Then
                    ElseIf bIsAsynchronousRequestFW = True And bIsAsynchronousReqForRespFW = True Then
                        ObjDBUpdate.SaveRequestResponseXML(iRequestId, 4, xmlDocResponse.InnerXml)
                    Else
                        ObjDBUpdate.SaveRequestResponseXML(iRequestId, 1, xmlDocResponse.InnerXml)
                        ObjDBUpdate.UpdateRequestStatusByReqId(iRequestId, 3, "Request_CompleteTime")
                    End If
                Else
                    ' With xmlDocResponse set to Nothing, GenerateErrorXml's first lookup throws,
                    ' so its catch builds the default error reply from the current status fields.
                    xmlDocResponse = Nothing
                    xmlDocResponse = GenerateErrorXml(pXML)
                    ObjDBUpdate.SaveRequestResponseXML(iRequestId, 1, xmlDocResponse.InnerXml)
                    ObjDBUpdate.UpdateRequestStatusByReqId(iRequestId, 3, "Request_CompleteTime")
                End If
            Else
                ' XML validation failed : save received and processed request XML in table
                iRequestId = CreateFWInboundRequest(pXML, False, False)
                ' A rejected request is still recorded. A new row is created in synchronous form,
                ' moved through status 2 to 3, and the default error reply left by
                ' IsValidateRequest is saved as type 1.
                ObjDBUpdate.UpdateRequestStatusByReqId(iRequestId, 2, "Request_ProcessTime")
                ObjDBUpdate.SaveRequestResponseXML(iRequestId, 1, xmlDocResponse.InnerXml)
                ObjDBUpdate.UpdateRequestStatusByReqId(iRequestId, 3, "Request_CompleteTime")
            End If
            Return xmlDocResponse.InnerXml
        Catch ex As Exception
            ' The status is forced to F/1009. GenerateErrorXml then patches that status into a
            ' reply already built, or builds the default error reply if there is none.
            SetResponseStatusForInternalError()
            clsWriteErrorLog.WriteLogFilethrd("Error - ProcessRequest : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            Return GenerateErrorXml(pXML).InnerXml
        End Try
    End Function

    ''' <summary>
    ''' Completes a request stored earlier in asynchronous mode. It reloads the request XML (type 0)
    ''' by id, validates it again, builds the full synchronous reply and saves it as type 1 with
    ''' completion status. A later TokenNo call finds that type 1 row in
    ''' GenerateXMLResponseXMLDataDetailsBlockAsynRes.
    ''' </summary>
    Public Function ProcessRequestsAsynchronous(iRequest_ID As Integer, strRequestXML As String) As String
        Dim strRequestXMLForOld As String = ""
        Dim dsRequests As DataSet
        Try
            Dim obj As New NewDal()
            dsRequests = New DataSet()
            iRequestId = iRequest_ID
            ' 1. To Fetch the all the Request type service requests from XML_Data_Staging Table
            Try
                ' Integration type 5 matches the type UspCreateRequest writes in this class.
                ' Request_XML_Type 0 selects the stored request XML rather than a reply.
                dsRequests = obj.getDataTableBySP("UspGetXMLDataByRequestID",
                                                      "tbl",
                                                      New String() {"@Request_ID", "@Integration_Type", "@Request_XML_Type"},
                                                      New Object() {iRequestId, 5, 0})
            Catch ex As Exception
                ' If the lookup fails, strRequestXMLForOld is still empty. The caller receives an
                ' F/1009 error reply.
                strHostStatus = "F"
                strHostResponseCode = "1009"
                strErrorDescription = "Internal Error occurred: Please Contact Administrator"
                clsWriteErrorLog.WriteLogFilethrd("Error - GenerateXMLResponseXMLDataDetailsBlockAsynRes - " & Me.strModuleId & " : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
                Return GenerateErrorXml(strRequestXMLForOld).InnerXml
            End Try

            ' When no row comes back, strRequestXMLForOld stays empty, validation below fails and
            ' the default error reply is saved against the id.
            If dsRequests.Tables.Count > 0 Then
                If dsRequests.Tables(0).Rows.Count <> 0 Then
                    strRequestXMLForOld = Convert.ToString(dsRequests.Tables(0).Rows(0)("Request_XML"))
                End If
            End If
            Dim ObjDBUpdate As New clsDBUpdate
            Dim xmlDocRequest As New System.Xml.XmlDocument
            xmlDocRequest.XmlResolver = Nothing
            ' Forcing the synchronous path makes the data procedure run now.
            ' strIsAsynchronousRequestFW is not refreshed here, so IsAsynchronousMode carries
            ' whatever value the field currently holds.
            bIsAsynchronousRequestFW = False
            If IsValidateRequest(strRequestXMLForOld) = True Then
                xmlDocRequest.LoadXml(strRequestXMLForOld)

                ObjDBUpdate.UpdateRequestStatusByReqId(iRequestId, 2, "Request_ProcessTime")

                ' If GetData returns False, nothing is saved or marked complete on this path.
                If GetData(xmlDocRequest, False, False) = True Then
                    ObjDBUpdate.SaveRequestResponseXML(iRequestId, 1, xmlDocResponse.InnerXml)
                    ObjDBUpdate.UpdateRequestStatusByReqId(iRequestId, 3, "Request_CompleteTime")
                End If
            Else
                xmlDocResponse = Nothing
                xmlDocResponse = GenerateErrorXml(strRequestXMLForOld)
                ObjDBUpdate.SaveRequestResponseXML(iRequestId, 1, xmlDocResponse.InnerXml)
                ObjDBUpdate.UpdateRequestStatusByReqId(iRequestId, 3, "Request_CompleteTime")
            End If
            Return xmlDocResponse.InnerXml
        Catch ex As Exception
            SetResponseStatusForInternalError()
            clsWriteErrorLog.WriteLogFilethrd("Error - ProcessRequest : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            Return GenerateErrorXml(strRequestXMLForOld).InnerXml
        End Try
    End Function

    ''' <summary>
    ''' Reads the first ServiceId anywhere in the request and delegates to GenerateResponseXML. It
    ''' returns True when a reply was built and False when there is no ServiceId or building threw,
    ''' with the internal error status set. The local strModuleId hides the field of the same name,
    ''' so the field is not changed here.
    ''' </summary>
    Public Function GetData(ByVal xmlDocRequest As XmlDocument, ByVal bIsAsynchronousRequest As Boolean, ByVal bIsAsynchronousReqForResp As Boolean) As Boolean
        Dim strModuleId As String = ""
        Dim bcheckresultdata As Boolean = False
        Try
            If xmlDocRequest.GetElementsByTagName("ServiceId").Count > 0 Then
                strModuleId = xmlDocRequest.GetElementsByTagName("ServiceId").Item(0).InnerText

                GenerateResponseXML(xmlDocRequest, strModuleId, bIsAsynchronousRequest, bIsAsynchronousReqForResp)
                bcheckresultdata = True
            End If
            Return bcheckresultdata
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - GetData2 - " & strModuleId & " : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            SetResponseStatusForInternalError()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the four checks in order and stops at the first failure. Each failing check has already
    ''' set the status fields, and this method then puts the default error reply into
    ''' xmlDocResponse. The order matters because CheckRequiredXMLTag fills the channel fields that
    ''' IsValidChannel sends to the database.
    ''' </summary>
    Private Function IsValidateRequest(ByVal pXML As String) As Boolean
        Dim bResult As Boolean = False
        Try
            ' Cleared so that a reply left by an earlier call on this instance is not reused. On
            ' success it stays Nothing until GenerateResponseXML builds a new one.
            xmlDocResponse = Nothing
            If ValidateXML(pXML) = True Then
                Dim xmlDocRequest As New XmlDocument
                xmlDocRequest.XmlResolver = Nothing
                xmlDocRequest.LoadXml(pXML)

                If IsValidModuleId(xmlDocRequest) Then
                    If CheckRequiredXMLTag(xmlDocRequest) = True Then
                        If IsValidChannel(xmlDocRequest) = True Then
                            bResult = True
                        Else
                            xmlDocResponse = GenerateDefaultErrorXml()
                        End If
                    Else
                        xmlDocResponse = GenerateDefaultErrorXml()
                    End If
                Else
                    xmlDocResponse = GenerateDefaultErrorXml()
                End If
            Else
                xmlDocResponse = GenerateDefaultErrorXml()
            End If
            ' A rejected ServiceId leaves strModuleId empty. The label set here is what
            ' CreateFWInboundRequest stores as @Interface_Name for the invalid request.
            If strModuleId.Trim().Length = 0 Then
                strModuleId = "Invalid Request : Fundware Integration"
            End If
            Return bResult
        Catch ex As Exception
            strHostStatus = "F"
            strHostResponseCode = "1009"
            strErrorDescription = "Internal Error occur : Please contact to Administrator"
            strNumofBlocks = "0"
            ' GenerateDefaultErrorXml assigns xmlDocResponse itself, so the caller's Else branch
            ' still finds an error reply to save.
            GenerateDefaultErrorXml()
            clsWriteErrorLog.WriteLogFilethrd("Error - IsValidateRequest : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False only when the text is not well-formed XML, with code 1001. A document lacking
    ''' Header or Data still returns True but leaves bValidateXML False. When both exist, the Header
    ''' inner XML is kept for error replies.
    ''' </summary>
    Private Function ValidateXML(ByVal pXML As String) As Boolean
        Try
            Dim xmlDocRequest As New XmlDocument
            xmlDocRequest.XmlResolver = Nothing
            xmlDocRequest.LoadXml(pXML)
            If xmlDocRequest.GetElementsByTagName("Header").Count > 0 And xmlDocRequest.GetElementsByTagName("Data").Count > 0 Then
                bValidateXML = True
                ' DocumentElement("Header") finds only a direct child of the root. If Header
                ' exists only deeper in the tree, .InnerXml throws and the catch reports invalid
                ' XML.
                strInnerXMLRequestHeader = xmlDocRequest.DocumentElement("Header").InnerXml
            Else
                bValidateXML = False
            End If
            Return True
        Catch ex As Exception
            bValidateXML = False
            strHostStatus = "F"
            strHostResponseCode = "1001"
            strErrorDescription = "Invalid input XML"
            strNumofBlocks = "0"
            clsWriteErrorLog.WriteLogFilethrd("Error - ValidateXML - : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts only the twelve ServiceId values listed, compared exactly. The list matches the
    ''' Select Case in GenerateXMLResponseXMLDataDetailsBlock, so the two must change together. A
    ''' rejected value sets code 1005 and clears strModuleId.
    ''' </summary>
    Private Function IsValidModuleId(ByVal xmlDocRequest As XmlDocument) As Boolean
        Try
            strModuleId = ""
            If xmlDocRequest.GetElementsByTagName("ServiceId").Count > 0 Then
                strModuleId = xmlDocRequest.GetElementsByTagName("ServiceId").Item(0).InnerText
            End If
            If strModuleId = "FAWNAVUPD" Or strModuleId = "FAWPLANHLD" Or strModuleId = "FAWPAYCONF" Or strModuleId = "FAWPLANTAX" Or strModuleId = "FWDIVPERUNIT" Or strModuleId = "FWWHTDIVSET" Or strModuleId = "FWWHTCOUPONSET" Or strModuleId = "FAWOTHERPRDVALUE" Or strModuleId = "FAWBANKCR" Or strModuleId = "FAWVALCHEQNO" Or strModuleId = "FAWPENSIONFEES" Or strModuleId = "FAWDISTRATE" Then
                Return True
            Else
                strHostStatus = "F"
                strHostResponseCode = "1005"
                strErrorDescription = "Input XML is invalid : ServiceId is not found."
                strNumofBlocks = "0"
                strModuleId = ""
                Return False
            End If

        Catch ex As Exception
            strHostStatus = "F"
            strHostResponseCode = "1003"
            strErrorDescription = "Input XML is invalid : Required XML Tag is not found"
            strNumofBlocks = "0"
            clsWriteErrorLog.WriteLogFilethrd("Error - IsValidServiceId - : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Confirms that each required node exists. GetSingleNodeTextbyNodePath throws on a missing
    ''' node, and the catch turns that into code 1001. DataItem is read only to prove it is present.
    ''' </summary>
    Private Function CheckRequiredXMLTag(ByVal xmlDocRequest As XmlDocument) As Boolean
        Try
            strChannelId = GetSingleNodeTextbyNodePath(xmlDocRequest, "/Header/ChannelId")
            strChannelUserId = GetSingleNodeTextbyNodePath(xmlDocRequest, "/Header/ChannelUserId")
            ChannelPwd = GetSingleNodeTextbyNodePath(xmlDocRequest, "/Header/ChannelPwd")
            strHostUserId = GetSingleNodeTextbyNodePath(xmlDocRequest, "/Header/HostUserId")
            strMachineRef = GetSingleNodeTextbyNodePath(xmlDocRequest, "/Header/MachineRef")
            strModuleId = GetSingleNodeTextbyNodePath(xmlDocRequest, "/Header/ServiceId")
            Dim strDataItem As String = GetSingleNodeTextbyNodePath(xmlDocRequest, "/DataBlock/Data/DataItem")
            Return True
        Catch ex As Exception

            strHostStatus = "F"
            strHostResponseCode = "1001"
            strErrorDescription = "Input XML is invalid : Required XML Tag is not found "
            strNumofBlocks = "0"
            Return False
        End Try
    End Function

    Private Function IsValidChannel(ByVal xmlDocRequest As XmlDocument) As Boolean
        Dim bResChannelExists As Boolean = False
        Dim bResChannelLogin As Boolean
        Try
            bResChannelExists = False
            Dim objDAL As New NewDal
            ' USPChannelExists checks the channel name first. Only then is the user id and
            ' password checked by USPChannelLogin. Each scalar result is converted to Boolean.
            bResChannelExists = Convert.ToBoolean(objDAL.ExecuteScalarSP("USPChannelExists", New String() {"@ChannelName"}, New Object() {strChannelId}))
            '@ChannelName,@ChannelUserId,@ChannelPwd
            If bResChannelExists Then
                bResChannelLogin = Convert.ToBoolean(objDAL.ExecuteScalarSP("USPChannelLogin", New String() {"@ChannelName", "@ChannelUserId", "@ChannelPwd"}, New Object() {strChannelId, strChannelUserId, ChannelPwd}))
                If bResChannelLogin Then
                    ' On success the status becomes S/1010 with zero blocks. This stays in place
                    ' unless a later data step overwrites it, as the asynchronous path does with
                    ' the same values.
                    SetResponseStatus("S", "1010", "", "0")
                    bResChannelExists = True
                Else
                    SetResponseStatus("F", "1004", "Incorrect UserId or Password", "0")
                    bResChannelExists = False
                End If
            Else
                SetResponseStatus("F", "1002", "Invalid Channel Name", "0")
                bResChannelExists = False
            End If
            Return bResChannelExists
        Catch ex As Exception
            SetResponseStatusForInternalError()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the skeleton Reply/Header and Reply/DataBlock/DataHead and Data, copies the request's
    ''' Header and DataHead into it, then fills Data and status by mode. Exceptions are logged and
    ''' rethrown, so GetData reports False.
    ''' </summary>
    Private Function GenerateResponseXML(ByVal xmlDocRequest As XmlDocument, ByVal strModuleId As String, ByVal bIsAsynchronousRequest As Boolean, ByVal bIsAsynchronousReqForResp As Boolean) As Boolean
        Try
            xmlDocResponse = New XmlDocument
            Dim ReplyElement As XmlElement = xmlDocResponse.CreateElement("Reply")
            xmlDocResponse.AppendChild(ReplyElement)
            Dim HeaderElement As XmlElement = xmlDocResponse.CreateElement("Header")
            xmlDocResponse.DocumentElement.AppendChild(HeaderElement)
            Dim DataBlockElement As XmlElement
            DataBlockElement = xmlDocResponse.CreateElement("DataBlock")
            xmlDocResponse.DocumentElement.AppendChild(DataBlockElement)
            Dim DataHeadBlockElement As XmlElement
            DataHeadBlockElement = AddXMLNode(xmlDocResponse, DataBlockElement, "DataHead")
            Dim DataDetailsBlockElement As XmlElement
            DataDetailsBlockElement = AddXMLNode(xmlDocResponse, DataBlockElement, "Data")
            GenerateResponseHeaderBlockXml(xmlDocRequest, HeaderElement, strModuleId)
            GenerateXMLResponseXMLDataHeadBlock(xmlDocRequest, DataHeadBlockElement, strModuleId)

            'Changes for asynchronous mode FW response
            If bIsAsynchronousRequest = True And bIsAsynchronousReqForResp = True Then
                If GenerateXMLResponseXMLDataDetailsBlockAsynRes(xmlDocRequest, DataDetailsBlockElement, strModuleId, HeaderElement) = False Then
                    UpdateHeaderStatusInXMLResponse(HeaderElement)
                    If xmlDocResponse.GetElementsByTagName("DataHead").Count > 0 Then
                        AddXMLNode(xmlDocResponse, DataHeadBlockElement, "IsAsynchronousMode", strIsAsynchronousRequestFW)
                        ' TokenNo is added only when none exists, for example when the copied
                        ' DataHead already held one. An id of 123 gives "FAW123".
                        If xmlDocResponse.GetElementsByTagName("TokenNo").Count = 0 Then
                            AddXMLNode(xmlDocResponse, DataHeadBlockElement, "TokenNo", "FAW" & iRequestId)
                        End If
                    End If
                Else
                    ' Here xmlDocResponse holds the stored reply. TokenNo goes into that reply's
                    ' own first DataHead when it has none.
                    If xmlDocResponse.GetElementsByTagName("DataHead").Count > 0 Then
                        AddXMLNode(xmlDocResponse, DataHeadBlockElement, "IsAsynchronousMode", strIsAsynchronousRequestFW)
                        If xmlDocResponse.GetElementsByTagName("TokenNo").Count = 0 Then
                            AddXMLNode(xmlDocResponse, CType(xmlDocResponse.GetElementsByTagName("DataHead").Item(0), XmlElement), "TokenNo", "FAW" & iRequestId)
                        End If
                    End If
                End If
            Else
                ' Synchronous or first asynchronous call. The mode and TokenNo are added before
                ' the data step. On a first asynchronous call the data step only sets S/1010, and
                ' the token reply is saved as type 2 so the caller can come back with the token.
                If xmlDocResponse.GetElementsByTagName("DataHead").Count > 0 Then
                    AddXMLNode(xmlDocResponse, DataHeadBlockElement, "IsAsynchronousMode", strIsAsynchronousRequestFW)
                    If xmlDocResponse.GetElementsByTagName("TokenNo").Count = 0 Then
                        AddXMLNode(xmlDocResponse, DataHeadBlockElement, "TokenNo", "FAW" & iRequestId)
                    End If
                End If
                GenerateXMLResponseXMLDataDetailsBlock(xmlDocRequest, DataDetailsBlockElement, strModuleId, HeaderElement, bIsAsynchronousRequest)
                UpdateHeaderStatusInXMLResponse(HeaderElement)
                If bIsAsynchronousRequest = True Then
                    Dim clsUpdate As New clsDBUpdate
                    clsUpdate.SaveRequestResponseXML(iRequestId, 2, xmlDocResponse.InnerXml)
                End If
            End If
            Return True
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - GenerateResponseXML - " & strModuleId & " : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            Throw ex
        End Try
    End Function

    'Add Header block in response xml
    Private Function GenerateResponseHeaderBlockXml(ByVal xmlDocRequest As XmlDocument, ByVal parentNodeHeader As XmlElement, ByVal strModuleId As String) As Boolean
        Try

            ' The request Header is copied verbatim. If it already contains HostStatus,
            ' HostResponseCode or NumofBlocks, UpdateHeaderStatusInXMLResponse updates those
            ' elements instead of appending new ones.
            Dim strHeaderInnerXml As String = xmlDocRequest.DocumentElement("Header").InnerXml
            parentNodeHeader.InnerXml = strHeaderInnerXml
            Return True
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - GenerateResponseHeaderBlockXml - " & strModuleId & " : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            SetResponseStatusForInternalError()
            Throw ex
        End Try
    End Function

    Private Function GenerateXMLResponseXMLDataHeadBlock(ByVal xmlDocRequest As XmlDocument, ByVal parentNodeDataHead As XmlElement, ByVal strModuleId As String) As Boolean
        Try
            If xmlDocRequest.GetElementsByTagName("DataHead").Count > 0 Then
                ' Only the first DataHead anywhere in the request is copied. Without one, the
                ' reply DataHead starts empty and receives only IsAsynchronousMode and TokenNo.
                parentNodeDataHead.InnerXml = xmlDocRequest.GetElementsByTagName("DataHead").Item(0).InnerXml
            End If
            Return True
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - GenerateXMLResponseXMLDataHeadBlock - " & strModuleId & " : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            SetResponseStatusForInternalError()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' In asynchronous mode it only records S/1010 with zero blocks and does not touch the
    ''' database. Otherwise every accepted ServiceId calls Usp_ProcessFundWareRequest with the full
    ''' request XML. The first column of the first row must be an XML string whose DataItem count
    ''' becomes NumofBlocks and whose first Data element supplies the reply Data.
    ''' </summary>
    Private Function GenerateXMLResponseXMLDataDetailsBlock(ByVal xmlDocRequest As XmlDocument, ByVal parentNodeDataDetails As XmlElement, ByVal strModuleId As String, ByVal parentNodeHeader As XmlElement, ByVal bIsAsynchronousRequest As Boolean) As Boolean
        Dim iTotalElement As Integer = 0
        Try
            Dim dsData As New DataSet()
            Dim objDAL As New NewDal()

            'Changes for asynchronous mode FW response
            If bIsAsynchronousRequest = True Then
                ' The integer 0 is converted implicitly to the string "0".
                strNumofBlocks = 0
                strHostStatus = "S"
                strHostResponseCode = "1010"
                Return True
            Else
                'Fetching data
                Select Case strModuleId
                    Case "FAWNAVUPD"
                        dsData = objDAL.getDataTableBySP("Usp_ProcessFundWareRequest", "tbl", New String() {"@RequestXml", "@ServiceId"}, New Object() {xmlDocRequest.InnerXml, strModuleId})
                    Case "FAWPLANHLD"
                        dsData = objDAL.getDataTableBySP("Usp_ProcessFundWareRequest", "tbl", New String() {"@RequestXml", "@ServiceId"}, New Object() {xmlDocRequest.InnerXml, strModuleId})
                    Case "FAWPAYCONF"
                        dsData = objDAL.getDataTableBySP("Usp_ProcessFundWareRequest", "tbl", New String() {"@RequestXml", "@ServiceId"}, New Object() {xmlDocRequest.InnerXml, strModuleId})
                    Case "FAWPLANTAX"
                        dsData = objDAL.getDataTableBySP("Usp_ProcessFundWareRequest", "tbl", New String() {"@RequestXml", "@ServiceId"}, New Object() {xmlDocRequest.InnerXml, strModuleId})
                    Case "FWDIVPERUNIT"
                        dsData = objDAL.getDataTableBySP("Usp_ProcessFundWareRequest", "tbl", New String() {"@RequestXml", "@ServiceId"}, New Object() {xmlDocRequest.InnerXml, strModuleId})
                    Case "FWWHTDIVSET"
                        dsData = objDAL.getDataTableBySP("Usp_ProcessFundWareRequest", "tbl", New String() {"@RequestXml", "@ServiceId"}, New Object() {xmlDocRequest.InnerXml, strModuleId})
                    Case "FWWHTCOUPONSET"
                        dsData = objDAL.getDataTableBySP("Usp_ProcessFundWareRequest", "tbl", New String() {"@RequestXml", "@ServiceId"}, New Object() {xmlDocRequest.InnerXml, strModuleId})
                    Case "FAWOTHERPRDVALUE"
                        dsData = objDAL.getDataTableBySP("Usp_ProcessFundWareRequest", "tbl", New String() {"@RequestXml", "@ServiceId"}, New Object() {xmlDocRequest.InnerXml, strModuleId})
                    Case "FAWBANKCR"
                        dsData = objDAL.getDataTableBySP("Usp_ProcessFundWareRequest", "tbl", New String() {"@RequestXml", "@ServiceId"}, New Object() {xmlDocRequest.InnerXml, strModuleId})
                    Case "FAWVALCHEQNO"
                        dsData = objDAL.getDataTableBySP("Usp_ProcessFundWareRequest", "tbl", New String() {"@RequestXml", "@ServiceId"}, New Object() {xmlDocRequest.InnerXml, strModuleId})
                    Case "FAWPENSIONFEES"
                        dsData = objDAL.getDataTableBySP("Usp_ProcessFundWareRequest", "tbl", New String() {"@RequestXml", "@ServiceId"}, New Object() {xmlDocRequest.InnerXml, strModuleId})
                    Case "FAWDISTRATE"
                        dsData = objDAL.getDataTableBySP("Usp_ProcessFundWareRequest", "tbl", New String() {"@RequestXml", "@ServiceId"}, New Object() {xmlDocRequest.InnerXml, strModuleId})
                End Select

                ' Example: a result holding 3 DataItem elements gives NumofBlocks "3", code 1000
                ' and status S. No rows or no DataItem gives F/1008 "No Record Found" but still
                ' returns True, so a normal reply is built. An unlisted ServiceId leaves dsData
                ' without tables and yields internal error 1009.
                If dsData.Tables.Count > 0 Then
                    If dsData.Tables(0).Rows.Count <> 0 Then
                        Dim dtData As DataTable = dsData.Tables(0)
                        Dim xmlDocDetails As New XmlDocument
                        xmlDocDetails.LoadXml(Convert.ToString(dtData.Rows(0).Item(0)))
                        iTotalElement = xmlDocDetails.GetElementsByTagName("DataItem").Count
                        If iTotalElement > 0 Then
                            'Added Commom status checking condition here as  per development discussion (17/09/2106)
                            If strModuleId = "FWDIVPERUNIT" Then
                                ' Only for FWDIVPERUNIT does the first Status element in the
                                ' result decide HostStatus. If the result has no Status element,
                                ' Item(0) is Nothing, the access throws and the catch rethrows as
                                ' an internal error.
                                If xmlDocDetails.GetElementsByTagName("Status").Item(0).InnerText = "F" Then
                                    strHostStatus = "F"
                                Else
                                    strHostStatus = "S"
                                End If
                            Else
                                strHostStatus = "S"
                            End If
                            parentNodeDataDetails.InnerXml = xmlDocDetails.GetElementsByTagName("Data").Item(0).InnerXml
                            strNumofBlocks = Convert.ToString(iTotalElement)
                            strHostResponseCode = "1000"
                            strErrorDescription = ""
                            Return True
                        Else
                            strHostStatus = "F"
                            strHostResponseCode = "1008"
                            strErrorDescription = "No Record Found"
                            strNumofBlocks = "0"
                            Return True
                        End If
                    Else
                        strHostStatus = "F"
                        strHostResponseCode = "1008"
                        strErrorDescription = "No Record Found"
                        strNumofBlocks = "0"
                        Return True
                    End If
                Else
                    SetResponseStatusForInternalError()
                    Return False
                End If
            End If
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - GenerateXMLResponseXMLDataBlock - " & strModuleId & " : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            SetResponseStatusForInternalError()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Resolves a TokenNo follow-up using iRequestId, which ProcessRequest set from the token. A
    ''' stored reply (type 1) replaces xmlDocResponse and returns True. If only the request (type 0)
    ''' exists, it returns False with S/1010 "Request is under processing". If neither exists, it
    ''' returns False with F/1006.
    ''' </summary>
    Private Function GenerateXMLResponseXMLDataDetailsBlockAsynRes(ByVal xmlDocRequest As XmlDocument, ByVal parentNodeDataDetails As XmlElement, ByVal strModuleId As String, ByVal parentNodeHeader As XmlElement) As Boolean
        Try
            Dim objDAL As New NewDal()
            Dim ds As New DataSet()

            Try
                ' "FAW" is removed again from the id's string form, so the lookup works whether or
                ' not the prefix is still present.
                ds = objDAL.getDataTableBySP("UspGetXMLDataByRequestID", "tbl", New String() {"@Request_ID", "@Integration_Type", "@Request_XML_Type"}, New Object() {Replace(iRequestId, "FAW", ""), 5, 1})
            Catch ex As Exception
                strHostStatus = "F"
                strHostResponseCode = "1009"
                strErrorDescription = "Internal Error occurred: Please Contact Administrator"
                clsWriteErrorLog.WriteLogFilethrd("Error - GenerateXMLResponseXMLDataDetailsBlockAsynRes - " & strModuleId & " : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
                Return False
            End Try

            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    Dim strRequestXMLForDetails As String = Convert.ToString(ds.Tables(0).Rows(0)("Request_XML"))
                    Try
                        ' LoadXml replaces the whole content of xmlDocResponse, discarding the
                        ' skeleton, so the stored reply is returned as saved apart from TokenNo. A
                        ' parse failure gives F/1009.
                        xmlDocResponse.LoadXml(strRequestXMLForDetails)
                        Return True
                    Catch ex As Exception
                        strHostStatus = "F"
                        strHostResponseCode = "1009"
                        strErrorDescription = "Internal Error occurred: Please Contact Administrator"
                        clsWriteErrorLog.WriteLogFilethrd("Error XMl parse - AsynchronouseResponse XML  - " & strModuleId & " : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
                        Return False
                    End Try
                End If
            End If

            ' Reached only when no stored reply exists yet. Finding the original request
            ' distinguishes a request still waiting for ProcessRequestsAsynchronous from an
            ' unknown id.
            ds = objDAL.getDataTableBySP("UspGetXMLDataByRequestID", "tbl", New String() {"@Request_ID", "@Integration_Type", "@Request_XML_Type"}, New Object() {Replace(iRequestId, "FAW", ""), 5, 0})

            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    strHostStatus = "S"
                    strHostResponseCode = "1010"
                    strErrorDescription = "Request is under processing"
                    Return False
                End If
            End If
            strHostStatus = "F"
            strHostResponseCode = "1006"
            strErrorDescription = "Unknown Error occurred"
            Return False
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - GenerateXMLResponseXMLDataBlock - " & strModuleId & " : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            SetResponseStatusForInternalError()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes the three status fields into the reply Header, adding each element when absent and
    ''' updating it otherwise. Presence is checked across the whole document, but updates target
    ''' /Reply/Header. A status element must therefore sit in the Header for an update to succeed,
    ''' or UpdateXMLNodeInnerText throws and the exception is rethrown.
    ''' </summary>
    Private Function UpdateHeaderStatusInXMLResponse(ByVal parentNodeHeader As XmlElement) As Boolean
        Dim nlHostStatus As XmlNodeList
        Dim nlHostResponseCode As XmlNodeList
        Dim nlNumofBlocks As XmlNodeList
        Try
            nlHostStatus = xmlDocResponse.GetElementsByTagName("HostStatus")
            nlHostResponseCode = xmlDocResponse.GetElementsByTagName("HostResponseCode")
            nlNumofBlocks = xmlDocResponse.GetElementsByTagName("NumofBlocks")

            If (nlHostStatus.Count <= 0) Then
                AddXMLNode(xmlDocResponse, parentNodeHeader, "HostStatus", strHostStatus)
            Else
                UpdateXMLNodeInnerText(xmlDocResponse, "/Reply/Header/HostStatus", strHostStatus)
            End If

            If (nlHostResponseCode.Count <= 0) Then
                AddXMLNode(xmlDocResponse, parentNodeHeader, "HostResponseCode", strHostResponseCode)
            Else
                UpdateXMLNodeInnerText(xmlDocResponse, "/Reply/Header/HostResponseCode", strHostResponseCode)
            End If

            If (nlNumofBlocks.Count <= 0) Then
                AddXMLNode(xmlDocResponse, parentNodeHeader, "NumofBlocks", strNumofBlocks)
            Else
                UpdateXMLNodeInnerText(xmlDocResponse, "/Reply/Header/NumofBlocks", strNumofBlocks)
            End If

            Return True
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - UpdateHeaderStatus - " & strModuleId & " : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            SetResponseStatusForInternalError()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' When xmlDocResponse already has a Header with HostStatus, it patches status and code in
    ''' place and recounts NumofBlocks. Otherwise, or on any exception such as xmlDocResponse being
    ''' Nothing, it returns the default error reply, which also replaces xmlDocResponse.
    ''' </summary>
    Private Function GenerateErrorXml(ByVal pXML As String) As XmlDocument
        Try
            Dim nlHostStatus As XmlNodeList
            Dim nlHeader As XmlNodeList
            nlHeader = xmlDocResponse.GetElementsByTagName("Header")


            If (nlHeader.Count > 0) Then
                nlHostStatus = xmlDocResponse.GetElementsByTagName("HostStatus")
                If (nlHostStatus.Count > 0) Then
                    If UpdateXMLNodeInnerText(xmlDocResponse, "/Reply/Header/HostStatus", strHostStatus) And UpdateXMLNodeInnerText(xmlDocResponse, "/Reply/Header/HostResponseCode", strHostResponseCode) Then
                        Dim inumofBlocks As Integer = 0
                        ' NumofBlocks is recounted from the DataItem elements actually present,
                        ' for example 2 DataItems gives "2". This integer is passed to a string
                        ' parameter and converted implicitly.
                        inumofBlocks = xmlDocResponse.GetElementsByTagName("DataItem").Count
                        If xmlDocResponse.GetElementsByTagName("NumofBlocks").Count > 0 Then
                            UpdateXMLNodeInnerText(xmlDocResponse, "/Reply/Header/NumofBlocks", inumofBlocks)
                        End If
                        Return xmlDocResponse
                    Else
                        Return GenerateDefaultErrorXml()
                    End If
                Else
                    Return GenerateDefaultErrorXml()
                End If
            Else
                Return GenerateDefaultErrorXml()
            End If
        Catch ex As Exception
            Return GenerateDefaultErrorXml()
        End Try
    End Function
    ''' <summary>
    ''' Builds a minimal Reply/Header plus DataBlock/Data. HostStatus is always "F" whatever
    ''' strHostStatus holds. The Header carries the caller's header fields only after a successful
    ''' ValidateXML. The result is also stored in xmlDocResponse, which IsValidateRequest relies on.
    ''' </summary>
    Private Function GenerateDefaultErrorXml() As XmlDocument
        Dim xmlDocTemp As New System.Xml.XmlDocument
        Dim ReplyElement As XmlElement = xmlDocTemp.CreateElement("Reply")
        xmlDocTemp.AppendChild(ReplyElement)
        Dim HeaderElement As XmlElement = AddXMLNode(xmlDocTemp, ReplyElement, "Header")
        If (bValidateXML = True And strInnerXMLRequestHeader.Trim.Length > 0) Then
            HeaderElement.InnerXml = strInnerXMLRequestHeader
        End If
        Dim DataBlockElement As XmlElement = AddXMLNode(xmlDocTemp, ReplyElement, "DataBlock")
        DataBlockElement = AddXMLNode(xmlDocTemp, DataBlockElement, "Data")
        AddXMLNode(xmlDocTemp, HeaderElement, "HostStatus", "F")
        ' An empty code means no step recorded a reason, so internal error 1009 is used.
        If (strHostResponseCode.Trim.Length = 0) Then
            strHostResponseCode = "1009"
            strErrorDescription = "Internal Error occur : Please Contact to Administrator"
        End If
        If (strHostResponseCode.Trim = "1010") Then
            strErrorDescription = "Request is under processing"
        End If
        AddXMLNode(xmlDocTemp, HeaderElement, "HostResponseCode", strHostResponseCode)
        AddXMLNode(xmlDocTemp, HeaderElement, "NumofBlocks", strNumofBlocks)
        xmlDocResponse = xmlDocTemp
        Return xmlDocResponse
    End Function

    ''' <summary>
    ''' Prefixes the root element's local name to form a path relative to the document node. For
    ''' example, root Request and "/Header/ChannelId" give "Request/Header/ChannelId". A missing
    ''' node leaves node as Nothing, and .InnerXml throws, which callers use to detect missing tags.
    ''' Child markup comes back as text.
    ''' </summary>
    Private Function GetSingleNodeTextbyNodePath(ByVal xmlDoc As XmlDocument, ByVal strNodePath As String) As String
        strNodePath = xmlDoc.DocumentElement.LocalName & strNodePath
        Dim node As XmlNode = xmlDoc.SelectSingleNode(strNodePath)
        Return node.InnerXml
    End Function
    'Added child node
    Private Function AddXMLNode(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String) As XmlElement
        ' The overload with text is used for status, mode and token values. The overload without
        ' text creates container elements such as Header, DataBlock and Data. Both append to the
        ' end of parentNode.
        Dim newnode As XmlElement = xmlDoc.CreateElement(strNode)
        Dim newText As XmlText = xmlDoc.CreateTextNode(strNodeText)
        parentNode.AppendChild(newnode)
        newnode.AppendChild(newText)
        Return newnode
    End Function
    'Added child node
    Private Function AddXMLNode(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String) As XmlElement
        Dim newnode As XmlElement = xmlDoc.CreateElement(strNode)
        parentNode.AppendChild(newnode)
        Return newnode
    End Function

    ''' <summary>
    ''' The parameter hides the field of the same name, so any document can be updated. A path that
    ''' matches nothing leaves node as Nothing, and the assignment throws. The exception is logged
    ''' and rethrown, and GenerateErrorXml catches it and falls back to the default error reply.
    ''' </summary>
    Private Function UpdateXMLNodeInnerText(ByVal xmlDocResponse As XmlDocument, ByVal strNodeXpath As String, ByVal strNodeInnerText As String) As Boolean
        Try
            Dim node As XmlNode = xmlDocResponse.SelectSingleNode(strNodeXpath)
            node.InnerText = strNodeInnerText
            Return True
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - UpdateXMLNodeInnerText -  : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            Throw ex
        End Try
    End Function

    Private Sub SetResponseStatus(ByVal HostStatus As String, ByVal HostResponseCode As String, ByVal ErrorDescription As String, ByVal NumofBlocks As String)
        strHostStatus = HostStatus
        strHostResponseCode = HostResponseCode
        strErrorDescription = ErrorDescription
        strNumofBlocks = NumofBlocks
    End Sub

    ''' <summary>
    ''' Every caller in this class passes no message, so the description is always the default text.
    ''' The block count is reset to "0" so error replies report no data.
    ''' </summary>
    Private Sub SetResponseStatusForInternalError(Optional ByVal strErrorDescriptionMsg As String = "")
        strHostStatus = "F"
        strHostResponseCode = "1009"
        If strErrorDescriptionMsg.Trim() <> "" Then
            strErrorDescription = strErrorDescriptionMsg
        Else
            strErrorDescription = "Internal Error occur : Please contact to Administrator"
        End If
        strNumofBlocks = "0"
    End Sub

    ''' <summary>
    ''' Expects a day at positions 0-1, a month at 3-4 and a year at 6-9, as in dd/mm/yyyy, and
    ''' returns dd-Mon-yyyy. For example, month "03" becomes "Mar". A non-numeric month throws when
    ''' converted to Integer for GetCMonth. Input shorter than 10 characters after trimming returns
    ''' an empty string.
    ''' </summary>
    Private Function TextToSQLDate(ByVal text As String) As String
        If text.Trim().Length < 10 Then
            Return ""
        End If
        Dim strDay As String = text.Substring(0, 2)
        Dim strMonth As String = text.Substring(3, 2)
        Dim strYear As String = text.Substring(6, 4)
        Dim strCMonth As String = GetCMonth(strMonth)
        Dim strSQLDate As String = strDay & "-" & strCMonth & "-" & strYear
        Return strSQLDate
    End Function
    ''' <summary>
    ''' Reverses TextToSQLDate. A day at 0-1, a three-letter month at 3-5 and a year at 7-10 give
    ''' dd-mm-yyyy, so month "Mar" gives "03". An unrecognised month abbreviation leaves an empty
    ''' month part.
    ''' </summary>
    Private Function SQLDateToStr(ByVal text As String) As String
        If text.Trim().Length < 11 Then
            Return ""
        End If
        Dim strDay As String = text.Substring(0, 2)
        Dim strMonth As String = text.Substring(3, 3)
        Dim strYear As String = text.Substring(7, 4)
        Dim strNumMonth As String = GetNumMonth(strMonth)
        Dim strSQLDate As String = strDay & "-" & strNumMonth & "-" & strYear
        Return strSQLDate
    End Function

    ''' <summary>
    ''' Reorders dd?mm?yyyy into an eight-digit yyyymmdd string with no separators, using the same
    ''' fixed positions as TextToSQLDate.
    ''' </summary>
    Private Function FormatDateToText(ByVal text As String) As String
        If text.Trim().Length < 10 Then
            Return ""
        End If
        Dim strDay As String = text.Substring(0, 2)
        Dim strMonth As String = text.Substring(3, 2)
        Dim strYear As String = text.Substring(6, 4)
        Dim strDate As String = strYear & strMonth & strDay
        Return strDate
    End Function

    ''' <summary>
    ''' Takes the dd-Mon-yyyy layout used by SQLDateToStr and returns yyyymmdd, with the month
    ''' abbreviation turned into two digits by GetNumMonth.
    ''' </summary>
    Private Function FormatDateToText1(ByVal text As String) As String
        If text.Trim().Length < 11 Then
            Return ""
        End If

        Dim strDay As String = text.Substring(0, 2)
        Dim strMonth As String = text.Substring(3, 3)
        Dim strNumMonth As String = GetNumMonth(strMonth)
        Dim strYear As String = text.Substring(7, 4)
        Dim strDate As String = strYear & strNumMonth & strDay
        Return strDate
    End Function

    ''' <summary>
    ''' Maps 1 to 12 to three-letter English month abbreviations. Any other value matches no case
    ''' and the function returns Nothing, which concatenates as an empty string.
    ''' </summary>
    Private Function GetCMonth(ByVal Int As Integer) As String
        Select Case Int
            Case 1
                Return "Jan"
            Case 2
                Return "Feb"
            Case 3
                Return "Mar"
            Case 4
                Return "Apr"
            Case 5
                Return "May"
            Case 6
                Return "Jun"
            Case 7
                Return "Jul"
            Case 8
                Return "Aug"
            Case 9
                Return "Sep"
            Case 10
                Return "Oct"
            Case 11
                Return "Nov"
            Case 12
                Return "Dec"
        End Select
    End Function

    ''' <summary>
    ''' Exact, case-sensitive lookup of a three-letter abbreviation to a two-digit month. "Mar"
    ''' gives "03", while "MAR" or "Mars" return Nothing.
    ''' </summary>
    Private Function GetNumMonth(ByVal Str As String) As String
        Select Case Str
            Case "Jan"
                Return "01"
            Case "Feb"
                Return "02"
            Case "Mar"
                Return "03"
            Case "Apr"
                Return "04"
            Case "May"
                Return "05"
            Case "Jun"
                Return "06"
            Case "Jul"
                Return "07"
            Case "Aug"
                Return "08"
            Case "Sep"
                Return "09"
            Case "Oct"
                Return "10"
            Case "Nov"
                Return "11"
            Case "Dec"
                Return "12"
        End Select

    End Function

    ''' <summary>
    ''' Inserts the request row through UspCreateRequest and returns the id now held in iRequestId.
    ''' A synchronous call starts at status 2 with a "yyyy-MMM-dd" pick time. An asynchronous first
    ''' call starts at status 0 with DateTime.Now in the default string format. A follow-up, or a
    ''' TokenNo arriving while asynchronous mode is off, inserts nothing and returns the id already
    ''' taken from the token.
    ''' </summary>
    Private Function CreateFWInboundRequest(ByVal pXML As String, ByVal bIsAsynchronousReqFW As Boolean, ByVal bIsAsynchronousReqForResFW As Boolean) As Integer
        Try
            Dim objDAL As New NewDal()
            If Not bIsAsynchronousReqFW And Not bIsAsynchronousReqForResFW Then
                ' Save XML in First Fundware Table : which is tbl_xml_data_staging
                ' save data
                iRequestId = Convert.ToString(objDAL.ExecuteScalarSP("UspCreateRequest",
                                       New String() {"@Integration_Type", "@Interface_Name", "@Request_Status", "@Request_PickTime", "@Request_CreatedFrom", "@Request_CreatedBy", "@Request_XML_Type", "@Request_XML"},
                                       New Object() {5, strModuleId, 2, DateTime.Now.ToString("yyyy-MMM-dd"), strMachineRef, strHostUserId, 0, pXML}))

            ElseIf bIsAsynchronousReqFW And Not bIsAsynchronousReqForResFW Then
                iRequestId = Convert.ToString(objDAL.ExecuteScalarSP("UspCreateRequest",
                                                      New String() {"@Integration_Type", "@Interface_Name", "@Request_Status", "@Request_PickTime", "@Request_CreatedFrom", "@Request_CreatedBy", "@Request_XML_Type", "@Request_XML"},
                                                      New Object() {5, strModuleId, 0, DateTime.Now.ToString(), strMachineRef, strHostUserId, 0, pXML}))

            ElseIf bIsAsynchronousReqFW And bIsAsynchronousReqForResFW Then
                'the Asynchronous response xml is already saved and updated in tbl_xml_data here so no need to update again
            End If
            Return iRequestId
        Catch ex As Exception
            ' Failure here sets F/1009 and rethrows, so ProcessRequest's catch returns the error
            ' reply and no row id is used further.
            clsWriteErrorLog.WriteLogFilethrd("Error - CreateFWInboundRequest - : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            SetResponseStatusForInternalError()
            Throw ex
        End Try
    End Function

    Private Function CreateRequestServiceManagerFWInbound(ByVal pXML As String, ByVal strRequestId As String) As Boolean
        Return True
    End Function
End Class
