' Answers EBT host requests by reading canned XML replies from files under an emulator subfolder,
' choosing the file by the four-digit message ID. The reply is parsed, passed through
' RemoveAllNamespaces and reduced to a result string. Balance (3200) and cardholder search (3600)
' replies are also handed on for further processing when IsValidHostResponse accepts their return
' code. Sign-on (0000) stores its result in the shared _securityToken field. The request and a
' response derived from the result are then written to the message log.
Option Explicit On
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Security.Cryptography
Imports System.Threading

Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.EBTCardReader.Interface.BusinessEntities


Partial Public Class ModuleController
    Inherits WorkItemController
    Implements IDisposable



#Region " Private Methods "

    ''' <summary>
    ''' Returns one of four things: the text of the result element for msgID, "0000" for a sign-on
    ''' that yielded a token, an empty string when no reply file was found or the element is absent,
    ''' or "9999" when any exception occurs inside the Try block.
    ''' </summary>
    Private Function SendReceiveEBTHostMessage(ByVal msgID As String, ByVal incF_ID As Guid, ByVal xmlMsg As XElement) As String

        Dim sendReceiveResults As String = String.Empty
        Dim retryCnt As Integer = 0
        Dim xmlResponse As String = String.Empty
        Dim xelResponse As XElement = Nothing

        Try

            ' Each pass checks the same file again, and the loop ends as soon as a non-blank reply
            ' has been read. An unrecognised msgID or a missing file therefore runs all
            ' _retryCount passes and leaves xmlResponse empty.
            While retryCnt < _retryCount

                Select Case msgID
                    Case "0000"

                        If File.Exists(BASEPATH & _emulatorSubDir & "\SignOn.xml") Then

                            xmlResponse = XElement.Load(BASEPATH & _emulatorSubDir & "\SignOn.xml").ToString

                        End If

                    Case "1000"

                        If File.Exists(BASEPATH & _emulatorSubDir & "\CreateEBA.xml") Then

                            xmlResponse = XElement.Load(BASEPATH & _emulatorSubDir & "\CreateEBA.xml").ToString

                        End If

                    Case "1100"

                        If File.Exists(BASEPATH & _emulatorSubDir & "\UpdateEBA.xml") Then

                            xmlResponse = XElement.Load(BASEPATH & _emulatorSubDir & "\UpdateEBA.xml").ToString

                        End If

                    Case "1300"

                        If File.Exists(BASEPATH & _emulatorSubDir & "\AddCardAndCardholder.xml") Then

                            xmlResponse = XElement.Load(BASEPATH & _emulatorSubDir & "\AddCardAndCardholder.xml").ToString

                        End If

                    Case "1400"

                        If File.Exists(BASEPATH & _emulatorSubDir & "\UpdateCardAndCardholder.xml") Then

                            xmlResponse = XElement.Load(BASEPATH & _emulatorSubDir & "\UpdateCardAndCardholder.xml").ToString

                        End If

                    Case "2000"

                        If File.Exists(BASEPATH & _emulatorSubDir & "\AdjustBenefits.xml") Then

                            xmlResponse = XElement.Load(BASEPATH & _emulatorSubDir & "\AdjustBenefits.xml").ToString

                        End If

                    Case "3200"

                        If File.Exists(BASEPATH & _emulatorSubDir & "\GetBenefitBalance.xml") Then

                            xmlResponse = XElement.Load(BASEPATH & _emulatorSubDir & "\GetBenefitBalance.xml").ToString

                        End If

                    Case "3500"

                        If File.Exists(BASEPATH & _emulatorSubDir & "\UnlockPIN.xml") Then

                            xmlResponse = XElement.Load(BASEPATH & _emulatorSubDir & "\UnlockPIN.xml").ToString

                        End If

                    Case "3600"

                        If File.Exists(BASEPATH & _emulatorSubDir & "\GetCardholdersAndCards.xml") Then

                            xmlResponse = XElement.Load(BASEPATH & _emulatorSubDir & "\GetCardholdersAndCards.xml").ToString

                        End If

                End Select

                If Not String.IsNullOrWhiteSpace(xmlResponse) Then

                    Exit While

                End If


                retryCnt += 1

            End While

            ' The one-second pause runs on every call, whether or not a reply was found.
            Threading.Thread.Sleep(1000)

            ' If _retryCount is zero or less the loop never runs, so both tests fail and the
            ' result stays empty. Either way, parsing happens only when a non-blank reply was
            ' read.
            If retryCnt < _retryCount OrElse Not String.IsNullOrWhiteSpace(xmlResponse) Then

                xelResponse = XElement.Parse(xmlResponse)
                ' The name comparisons below use plain local names such as "SignOnResult", and
                ' they are made against the element returned here rather than the parsed original.
                xelResponse = RemoveAllNamespaces(xelResponse)

                Select Case msgID

                    Case "0000"

                        ' Every direct child node is cast to XElement, so a text or comment node
                        ' at the top level throws and the call ends in "9999". The matched element
                        ' converts to its text value, or to Nothing if no child has that name.
                        sendReceiveResults = (From x In xelResponse.Nodes().Select(Function(x) CType(x, XElement)) _
                                              Where x.Name = "SignOnResult" _
                                              Select x).FirstOrDefault

                        ' A blank token is still stored, clearing any earlier token, and the
                        ' result becomes empty. A non-blank token turns the result into "0000".
                        If String.IsNullOrWhiteSpace(sendReceiveResults) Then

                            _securityToken = sendReceiveResults
                            sendReceiveResults = ""

                        Else

                            _securityToken = sendReceiveResults
                            sendReceiveResults = "0000"

                        End If

                    Case "1000"

                        sendReceiveResults = (From x In xelResponse.Nodes().Select(Function(x) CType(x, XElement)) _
                                              Where x.Name = "CreateEBAResult" _
                                              Select x).FirstOrDefault

                    Case "1100"

                        sendReceiveResults = (From x In xelResponse.Nodes().Select(Function(x) CType(x, XElement)) _
                                              Where x.Name = "UpdateEBAResult" _
                                              Select x).FirstOrDefault

                    Case "1300"

                        sendReceiveResults = (From x In xelResponse.Nodes().Select(Function(x) CType(x, XElement)) _
                                              Where x.Name = "AddCardholderResult" _
                                              Select x).FirstOrDefault

                    Case "1400"

                        sendReceiveResults = (From x In xelResponse.Nodes().Select(Function(x) CType(x, XElement)) _
                                              Where x.Name = "UpdateCardholderResult" _
                                              Select x).FirstOrDefault

                    Case "2000"

                        sendReceiveResults = (From x In xelResponse.Nodes().Select(Function(x) CType(x, XElement)) _
                                              Where x.Name = "AdjustBenefitsResult" _
                                              Select x).FirstOrDefault

                    Case "3200"

                        ' Takes the first FunctionReturnCode child of any BenefitBalanceObject
                        ' anywhere in the reply, not only under the root.
                        sendReceiveResults = xelResponse.XPathSelectElements("//BenefitBalanceObject").Elements("FunctionReturnCode").FirstOrDefault

                        ' When the return code is rejected, Exit Select leaves that code as the
                        ' result and skips ProcessBalanceResults.
                        If Not IsValidHostResponse(sendReceiveResults) Then

                            Exit Select

                        End If

                        ProcessBalanceResults(xelResponse)

                    Case "3500"

                        sendReceiveResults = (From x In xelResponse.Nodes().Select(Function(x) CType(x, XElement)) _
                                              Where x.Name = "UnlockPINResult" _
                                              Select x).FirstOrDefault

                    Case "3600"

                        sendReceiveResults = xelResponse.XPathSelectElements("//CardholderSearchResultObject").Elements("FunctionReturnCode").FirstOrDefault

                        ' As with 3200, the cardholder data is processed only when
                        ' IsValidHostResponse accepts the return code.
                        If Not IsValidHostResponse(sendReceiveResults) Then

                            Exit Select

                        End If

                        ProcessCardHolderReturn(xelResponse)

                End Select

            End If

        Catch ex As Exception

            ' This covers exceptions from file loading, parsing, the casts above and the Process
            ' calls alike.
            sendReceiveResults = "9999"

        End Try

        ' The unmodified result is kept so that the caller gets it back unchanged after the log
        ' entry is written.
        Dim sendReceiveResultsTemp As String = sendReceiveResults

        ' A leading minus sign is dropped for logging only. For example, " -12 " trims to "-12"
        ' and becomes "12" for GetMessageLogResponse, while "-12" is still returned.
        If Not String.IsNullOrWhiteSpace(sendReceiveResults) AndAlso sendReceiveResults.Trim.Substring(0, 1) = "-" Then

            sendReceiveResults = sendReceiveResults.Trim.Substring(1, sendReceiveResults.Trim.Length - 1)

        End If

        ' Write the response to the Message Log

        Dim msgLogResponse As cEBTMessageLogResponse = GetMessageLogResponse(sendReceiveResults)


        ' This runs outside the Try, so an exception here, including one from a Nothing xmlMsg,
        ' reaches the caller instead of becoming "9999".
        WriteToMessageLog(xmlMsg.ToString, msgID, incF_ID, msgLogResponse)

        sendReceiveResults = sendReceiveResultsTemp

        Return sendReceiveResults


    End Function

#End Region

End Class
