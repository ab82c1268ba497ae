' STAND-IN FOR THE POSTAL WEB TOOLS TRACKING SERVER (TRACKV2). IT ANSWERS THE TRACKREQUEST AND
' TRACKFIELDREQUEST CALLS OF SHIPPINGAPI.DLL AND SHIPPINGAPITEST.DLL FROM WEBTOOLSDATA.XML, SO THE
' LIBRARY CAN BE RUN AND TESTED ON THIS MACHINE THROUGH ITS OWN PROXY SETTINGS.

''' <summary>
''' LISTENS ON ONE PORT AND COMPUTES EVERY ANSWER FROM THE REQUEST AND THE DATA FILE BESIDE IT
''' </summary>
''' <remarks></remarks>
Public Class WebToolsServer

    ''' <summary>
    ''' TAKES PROXY-FORM REQUESTS FOR EITHER HOST NAME
    ''' </summary>
    ''' <remarks></remarks>
    Private moListener As New HttpListener

    ''' <summary>
    ''' USER IDS REGISTERED IN THE DATA FILE
    ''' </summary>
    ''' <remarks></remarks>
    Private moUsers As New HashSet(Of String)

    ''' <summary>
    ''' SHIPMENT ELEMENTS OF THE DATA FILE BY TRACKING NUMBER
    ''' </summary>
    ''' <remarks></remarks>
    Private moShipments As New Dictionary(Of String, XmlElement)

    Public Sub New(ByVal iPort As Integer)
        Dim oData As New XmlDocument
        oData.Load(Path.Combine(AppContext.BaseDirectory, "WebToolsData.xml"))
        For Each oUser As XmlElement In oData.SelectNodes("/WebToolsData/User")
            moUsers.Add(oUser.GetAttribute("ID"))
        Next
        For Each oShipment As XmlElement In oData.SelectNodes("/WebToolsData/Shipment")
            moShipments(oShipment.GetAttribute("ID")) = oShipment
        Next
        moListener.Prefixes.Add("http://*:" & iPort & "/")
    End Sub

    ''' <summary>
    ''' STARTS LISTENING AND SERVES REQUESTS ON A BACKGROUND THREAD
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Start()
        moListener.Start()
        Dim oThread As New Thread(AddressOf Listen)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    ''' <summary>
    ''' STOPS LISTENING
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub [Stop]()
        moListener.Close()
    End Sub

    Private Sub Listen()
        Do
            Dim oContext As HttpListenerContext
            Try
                oContext = moListener.GetContext()
            Catch ex As Exception
                ' THE LISTENER WAS CLOSED
                Exit Do
            End Try
            Dim sPage As String = oContext.Request.Url.AbsolutePath
            If sPage.EndsWith("/ShippingAPI.dll") OrElse sPage.EndsWith("/ShippingAPITest.dll") Then
                Dim aBody As Byte() = Encoding.UTF8.GetBytes(BuildAnswer(oContext.Request.QueryString("API"), oContext.Request.QueryString("XML")))
                oContext.Response.ContentType = "text/xml"
                oContext.Response.OutputStream.Write(aBody, 0, aBody.Length)
            Else
                oContext.Response.StatusCode = 404
            End If
            oContext.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' A ROOT ERROR FOR A BAD CALL, OTHERWISE ONE TRACKINFO PER TRACKID IN REQUEST ORDER
    ''' </summary>
    ''' <remarks></remarks>
    Private Function BuildAnswer(ByVal sApi As String, ByVal sXml As String) As String
        Dim oRequest As New XmlDocument
        Dim sError As String = ""
        If sApi <> "TrackV2" Then
            sError = "API Authorization failure. " & sApi & " is not a valid API name for this protocol."
        Else
            Try
                oRequest.LoadXml(sXml)
                If oRequest.DocumentElement.Name <> "TrackRequest" AndAlso oRequest.DocumentElement.Name <> "TrackFieldRequest" Then
                    sError = "Unknown request " & oRequest.DocumentElement.Name & "."
                ElseIf Not moUsers.Contains(oRequest.DocumentElement.GetAttribute("USERID")) Then
                    sError = "Authorization failure. The user ID is not registered."
                End If
            Catch ex As Exception
                sError = "Invalid XML in the request: " & ex.Message
            End Try
        End If

        Dim oBuilder As New StringBuilder
        Using oWriter As XmlWriter = XmlWriter.Create(oBuilder, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            If sError <> "" Then
                WriteError(oWriter, "80040B1A", sError)
            Else
                Dim bField As Boolean = oRequest.DocumentElement.Name = "TrackFieldRequest"
                oWriter.WriteStartElement("TrackResponse")
                For Each oTrackID As XmlElement In oRequest.DocumentElement.SelectNodes("TrackID")
                    Dim sID As String = oTrackID.GetAttribute("ID")
                    Dim oShipment As XmlElement = Nothing
                    oWriter.WriteStartElement("TrackInfo")
                    oWriter.WriteAttributeString("ID", sID)
                    If Not moShipments.TryGetValue(sID, oShipment) Then
                        WriteError(oWriter, "-2147219302", "No record of item " & sID & " was found.")
                    Else
                        WriteShipment(oWriter, oShipment, bField)
                    End If
                    oWriter.WriteEndElement()
                Next
                oWriter.WriteEndElement()
            End If
        End Using
        Return oBuilder.ToString()
    End Function

    Private Sub WriteError(ByVal oWriter As XmlWriter, ByVal sNumber As String, ByVal sDescription As String)
        oWriter.WriteStartElement("Error")
        oWriter.WriteElementString("Number", sNumber)
        oWriter.WriteElementString("Description", sDescription)
        oWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' THE NEWEST EVENT IS THE SUMMARY, EACH OLDER ONE A DETAIL: A LINE OF TEXT FOR TRACKREQUEST,
    ''' EVENT ELEMENTS FOR TRACKFIELDREQUEST
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteShipment(ByVal oWriter As XmlWriter, ByVal oShipment As XmlElement, ByVal bField As Boolean)
        If bField AndAlso oShipment.HasAttribute("GuaranteedDeliveryDate") Then
            oWriter.WriteElementString("GuaranteedDeliveryDate", oShipment.GetAttribute("GuaranteedDeliveryDate"))
        End If
        Dim oEvents As XmlNodeList = oShipment.SelectNodes("Event")
        For i As Integer = 0 To oEvents.Count - 1
            Dim oEvent As XmlElement = CType(oEvents(i), XmlElement)
            Dim sElement As String = If(i = 0, "TrackSummary", "TrackDetail")
            If Not bField Then
                Dim sPlace As String = String.Join(" ", New String() {oEvent.GetAttribute("City"), oEvent.GetAttribute("State"), oEvent.GetAttribute("ZIPCode"), oEvent.GetAttribute("Country")}.Where(Function(s) s <> ""))
                oWriter.WriteElementString(sElement, oEvent.GetAttribute("Text") & " at " & oEvent.GetAttribute("Time") & " on " & oEvent.GetAttribute("Date") & " in " & sPlace & ".")
            Else
                oWriter.WriteStartElement(sElement)
                oWriter.WriteElementString("EventTime", oEvent.GetAttribute("Time"))
                oWriter.WriteElementString("EventDate", oEvent.GetAttribute("Date"))
                oWriter.WriteElementString("Event", oEvent.GetAttribute("Text"))
                oWriter.WriteElementString("EventCity", oEvent.GetAttribute("City"))
                oWriter.WriteElementString("EventState", oEvent.GetAttribute("State"))
                oWriter.WriteElementString("EventZIPCode", oEvent.GetAttribute("ZIPCode"))
                oWriter.WriteElementString("EventCountry", oEvent.GetAttribute("Country"))
                If i = 0 Then
                    oWriter.WriteElementString("FirmName", oShipment.GetAttribute("FirmName"))
                    oWriter.WriteElementString("Name", oShipment.GetAttribute("Name"))
                    oWriter.WriteElementString("AuthorizedAgent", oShipment.GetAttribute("AuthorizedAgent"))
                End If
                oWriter.WriteEndElement()
            End If
        Next
    End Sub

End Class
