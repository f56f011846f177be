' Back-office stand-in (not the back office): the system behind Usp_ProcessFundWareRequest is another
' program. This one stores each non-empty DataItem of the request under its ServiceId and answers <Data>
' with one DataItem per item, Status S for a new item or F where the same item was stored before.
Public Module BackOffice
    Public Function Process(engine As SqlEngine, requestXml As String, serviceId As String) As SqlEngine.Result
        Dim request As New XmlDocument()
        request.LoadXml(requestXml)
        Dim reply As New StringBuilder("<Data>")
        engine.ExecuteBatch("CREATE TABLE IF NOT EXISTS back_office_item (ServiceId TEXT, Item TEXT)")
        For Each item As XmlElement In request.GetElementsByTagName("DataItem")
            Dim text = item.InnerXml.Trim()
            If text = "" Then Continue For
            Dim vars As New Dictionary(Of String, Object) From {{"ServiceId", serviceId}, {"Item", text}}
            Dim stored = engine.Run("SELECT COUNT(*) FROM back_office_item WHERE ServiceId = @ServiceId AND Item = @Item", vars)(0).Rows(0)(0) > 0
            engine.Run("INSERT INTO back_office_item (ServiceId, Item) VALUES (@ServiceId, @Item)", vars)
            reply.Append("<DataItem>" & text & "<Status>" & If(stored, "F", "S") & "</Status></DataItem>")
        Next
        Dim result As New SqlEngine.Result With {.Names = {"Data"}, .Types = {&HE7}, .RecordsAffected = 1}
        result.Rows.Add({reply.Append("</Data>").ToString()})
        Return result
    End Function
End Module
