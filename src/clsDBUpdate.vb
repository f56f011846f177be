Public Class clsDBUpdate

    'Save request / response XML by type : 0 request, 1 reply, 2 queued reply, 3 poll request, 4 poll reply
    Public Sub SaveRequestResponseXML(ByVal iRequestId As Integer, ByVal iRequestXMLType As Integer, ByVal strRequestXML As String)
        Dim objDAL As New NewDal()
        objDAL.ExecuteNONQuerySP("UspSaveRequestResponseXML",
                                 New String() {"@Request_ID", "@Request_XML_Type", "@Request_XML"},
                                 New Object() {iRequestId, iRequestXMLType, strRequestXML})
    End Sub

    'Update Request_Status and stamp the time column (Request_ProcessTime / Request_CompleteTime) chosen inside the procedure
    Public Sub UpdateRequestStatusByReqId(ByVal iRequestId As Integer, ByVal iRequestStatus As Integer, ByVal strColumnName As String)
        Dim objDAL As New NewDal()
        objDAL.ExecuteNONQuerySP("UspUpdateRequestStatusByReqId",
                                 New String() {"@Request_ID", "@Request_Status", "@ColumnName"},
                                 New Object() {iRequestId, iRequestStatus, strColumnName})
    End Sub
End Class
