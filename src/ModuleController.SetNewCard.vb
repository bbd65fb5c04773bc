' Replaces a family's EBT card and also looks up food-rule containers by category. SetNewCard
' makes sure the card session (_edis) exists, reads the new card's PAN, and rejects the card being
' replaced or any matching hot card in the family's card list. checkIfCardIsSameLA then checks the
' card against the logged-in clinic's local agency and the current family. Only after that are
' ChangePIN, UpdateCardState and WriteDemographics run, in that order, with a blank returned
' string meaning success at each step. On success the family's card numbers are moved to the new
' card. GetContainerID and GetContainerFromCategory find one container by joining the food-rule
' service's containers, products and food categories.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.CodeController.Interface.Services
Imports TALMEBEX.CodeController.Interface.BusinessEntities
Imports TALMEBEX.EDISController.Interface.Services
Imports TALMEBEX.EDISController.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.EBTHostController.Interface.Commands
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.LoginController
Imports TALMEBEX.ErrorLogController.Interface
Imports TALMEBEX.ErrorLogController.Interface.Services
Imports TALMEBEX.EBTCardReader.Interface
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.LAClinicCountiesController.Interface.Services
Imports TALMEBEX.LAClinicCountiesController.Interface.BusinessEntities
Imports TALMEBEX.InvestigatorFamily.Interface


Partial Public Class ModuleController
    Inherits WorkItemController
    Implements IDisposable

#Region "Private Constants"

#End Region


#Region "Change Card"

    ''' <summary>
    ''' Returns True only when WriteDemographics returns a blank result. Every other path shows a
    ''' message box and returns False. Callers must check the return value, because no exception
    ''' escapes the reading and writing steps.
    ''' </summary>
    Private Function SetNewCard(ByVal oldCardNumber As String) As Boolean

        Dim returnValue As Boolean = False
        Dim errorMessageService As ErrorMessageController.Interface.Services.IErrorMessageService = WorkItem.Services.Get(Of ErrorMessageController.Interface.Services.IErrorMessageService)(True)
        Dim validate As Boolean = True


        ' Creates the card session lazily. InitializeEDIS returning a blank string means success;
        ' any text leaves _edis as Nothing, which leads to the error branch at the end.
        ' SetCardReaderText runs whether or not initialization succeeded.
        If (_edis Is Nothing) Then
            If (String.IsNullOrWhiteSpace(_edisService.InitializeEDIS())) Then
                _edis = _edisService.EDIS
            End If
            SetCardReaderText()
        End If

        If Not _edis Is Nothing Then

            ' The PAN read is limited by the configured BIN and type. When the service rejects the
            ' card, its InvalidCardForSystem flag is checked later to choose the error message.
            Dim newCardNumber = _edisService.ReadPAN(LanguageCd, ValidPANBIN, ValidPANType)
            Dim newCardNumberD As Decimal = 0
            Dim newCardFormattedNumber As String = newCardNumber
            Dim newCardNumberU As ULong
            ' Formats the PAN for display only when it is purely numeric. For example,
            ' "6000123412341234" becomes "6000 1234 1234 1234". A non-numeric value is shown
            ' unchanged.
            If ULong.TryParse(newCardNumber, newCardNumberU) Then
                newCardFormattedNumber = Format(newCardNumberU, "#### #### #### ####")
            End If

            ' Rejects the card being replaced, so the same card cannot be set up again as its
            ' own replacement. A failed read (no PAN) goes on to the read error below.
            If Not String.IsNullOrEmpty(newCardNumber) AndAlso newCardNumber = oldCardNumber Then

                DisplayStatus("Attempting To re-initialize a previously issued card ...")
                validate = False

                Dim errMsg As cErrorMessage = errorMessageService.GetErrorMessage(10121)
                Dim dynamicValues As New List(Of String)
                dynamicValues.Add(newCardFormattedNumber)
                errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc, dynamicValues.ToArray())
                MessageBox.Show(errMsg.PublicErrorCd.ToString() & " " & errMsg.PublicErrorDc, "Replace Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else


                ' Each hot card whose trimmed number matches the new PAN clears validate and shows
                ' error 10604. The loop does not stop at the first match, so duplicate entries
                ' produce one message each.
                For Each ebt As cEBTCard In _currentIncomeFamily.cEBTCardList

                    If ebt.IsAHotCard And Trim(newCardNumber.ToString()) = Trim(ebt.CardNr.ToString()) Then
                        validate = False

                        Dim errMsg As cErrorMessage = errorMessageService.GetErrorMessage(10604)
                        Dim dynamicValues As New List(Of String)
                        dynamicValues.Add(newCardFormattedNumber)


                        errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc, dynamicValues.ToArray())
                        MessageBox.Show(errMsg.PublicErrorCd.ToString() & " " & errMsg.PublicErrorDc, "Replace Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Next
            End If

            ' With validate False, nothing is written to the card and the method returns False.
            If validate Then
                Try

                    ' The PAN must also parse as a Decimal, because newCardNumberD is the value
                    ' later stored on the family. A failed parse or an empty read falls to the
                    ' read-error branch below.
                    If (Not _edis Is Nothing) AndAlso newCardNumber.Length > 0 AndAlso _
                        Decimal.TryParse(newCardNumber, newCardNumberD) Then

                        If (checkIfCardIsSameLA(newCardNumber)) Then
                            DisplayMessage("New_PIN")

                            ' Each EDIS call returns a string in which blank means success. Any
                            ' text stops the chain, so a failure after ChangePIN leaves the later
                            ' steps unattempted.
                            If String.IsNullOrWhiteSpace(_edis.ChangePIN(PINAttemptsAllowed)) Then

                                If String.IsNullOrWhiteSpace(_edis.UpdateCardState()) Then

                                    Dim currentDemo As New EDISDataDefinitions.Demographics
                                    ' BuildDemographics fills currentDemo and returns its size. A
                                    ' size of zero or less is treated as a failure and reported
                                    ' with error 10142 instead of writing.
                                    Dim iDemoSize As Integer = BuildDemographics(currentDemo)

                                    If iDemoSize > 0 Then
                                        DisplayMessage("Write_Data")
                                        Dim result = _edis.WriteDemographics(currentDemo)

                                        returnValue = String.IsNullOrWhiteSpace(result)
                                        If String.IsNullOrWhiteSpace(result) Then
                                            DisplayMessage("Oper_Suc_Ready ")

                                            ' HotCardNr must take the old active number before
                                            ' ActiveCardNr is overwritten. For example, with
                                            ' active card 1111222233334444 and new card
                                            ' 5555666677778888, HotCardNr becomes 1111222233334444
                                            ' and both CardNr and ActiveCardNr become
                                            ' 5555666677778888. Without an active card, HotCardNr
                                            ' is left untouched.
                                            If _currentIncomeFamily.ActiveCardNr.HasValue Then
                                                _currentIncomeFamily.HotCardNr = _currentIncomeFamily.ActiveCardNr
                                                _currentIncomeFamily.CardNr = newCardNumberD
                                                _currentIncomeFamily.ActiveCardNr = newCardNumberD

                                            Else
                                                _currentIncomeFamily.CardNr = newCardNumberD
                                                _currentIncomeFamily.ActiveCardNr = newCardNumberD
                                            End If

                                        Else
                                            DisplayStatus("Write Demographics failed")

                                            Dim errMsg As cErrorMessage = errorMessageService.GetErrorMessage(10106)
                                            MessageBox.Show(errMsg.PublicErrorCd.ToString() + " " + errMsg.PublicErrorDc + " " + _edisService.ErrorMessage, "Write Card Demographics", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        End If

                                    Else

                                        DisplayStatus("Write Demographics failed")

                                        Dim errMsg As cErrorMessage = errorMessageService.GetErrorMessage(10142)
                                        MessageBox.Show(errMsg.PublicErrorCd.ToString() + " " + errMsg.PublicErrorDc + " " + _edisService.ErrorMessage, "Write Card Demographics", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    End If

                                Else

                                    DisplayStatus("Update Card State failed")

                                    Dim errMsg As cErrorMessage = errorMessageService.GetErrorMessage(10106)

                                    MessageBox.Show(errMsg.PublicErrorCd.ToString() + " " + errMsg.PublicErrorDc + " " + _edisService.ErrorMessage, "Change PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If

                            Else

                                DisplayStatus("Card data update failed")

                                Dim errMsg As cErrorMessage = errorMessageService.GetErrorMessage(10106)

                                MessageBox.Show(errMsg.PublicErrorCd.ToString() + " " + errMsg.PublicErrorDc + " " + _edisService.ErrorMessage, "Change PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If

                        Else

                            DisplayStatus("Local agency And clinic check failed")

                            Dim errMsg As cErrorMessage = errorMessageService.GetErrorMessage(10106)

                            MessageBox.Show(errMsg.PublicErrorCd.ToString() + " " + errMsg.PublicErrorDc + " " + _edisService.ErrorMessage, "Change PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If

                    Else
                        ' Distinguishes a card refused for its BIN or type from a plain read
                        ' failure. The read-failure message appends the service's ErrorMessage
                        ' text.
                        If _edisService.InvalidCardForSystem Then
                            MessageBox.Show("Card has invalid BIN Or Type, Valid BIN - " & ValidPANBIN & ", Valid Type - " & ValidPANType & " for the system " & SystemName,
                                            "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Else

                            Dim errMsg As cErrorMessage = errorMessageService.GetErrorMessage(10104)
                            errMsg.PublicErrorDc &= _edisService.ErrorMessage

                            MessageBox.Show(errMsg.PublicErrorCd.ToString() + " " + errMsg.PublicErrorDc, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End If


                Catch ex As Exception
                    ' Any exception in the card steps is caught here. Error 10120's text is
                    ' formatted with the exception message and ErrorMessage as its two placeholder
                    ' values.
                    DisplayStatus("Card data update failed")

                    Dim errMsg As cErrorMessage = errorMessageService.GetErrorMessage(10120)
                    Dim dynamicValues As New List(Of String)
                    dynamicValues.Add(ex.Message)
                    dynamicValues.Add(ErrorMessage)

                    errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc, dynamicValues.ToArray())
                    MessageBox.Show(errMsg.PublicErrorCd.ToString() + " " + errMsg.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

                Finally

                    ' Resets the reader prompt on every path through the Try, including success.
                    DisplayMessage("Default")

                End Try

            End If

        Else

            ' Reached when the card session could not be created, so no PAN was read.
            Dim errMsg As cErrorMessage = errorMessageService.GetErrorMessage(10106)
            errMsg.PublicErrorDc &= ErrorMessage

            MessageBox.Show(errMsg.PublicErrorCd.ToString() + " " + errMsg.PublicErrorDc, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)

            DisplayMessage("Default")

        End If


        Return returnValue
    End Function

    ''' <summary>
    ''' Returns True only when the card is found, has at least one transaction, and passes either
    ''' the local agency check (unassigned card) or the family check (assigned card). A card with an
    ''' empty transaction list returns False without any message.
    ''' </summary>
    Private Function checkIfCardIsSameLA(ByVal strCardNumber As String) As Boolean
        'verifications that card has the same local agency id and same clinic id as the clinic that the user is logged in to
        DisplayStatus("Verifying local agency and clinic on the card ...")

        Dim bReturn As Boolean = False
        Dim decCardNumber As Decimal = Convert.ToDecimal(strCardNumber)
        Dim errorMessageService As ErrorMessageController.Interface.Services.IErrorMessageService = WorkItem.Services.Get(Of ErrorMessageController.Interface.Services.IErrorMessageService)(True)
        Dim cardOnly As cEBTCard = Nothing

        ' Uses the already loaded EBTCardItem when the PAN is the family's active card. Otherwise
        ' it takes the first card in the list returned by Me(strCardNumber).
        If _currentIncomeFamily.ActiveCardNr IsNot Nothing AndAlso _currentIncomeFamily.ActiveCardNr.Value.ToString() = strCardNumber Then
            cardOnly = Me.EBTCardItem

        ElseIf Me(strCardNumber).cEBTCardList.Count > 0 Then
            cardOnly = Me(strCardNumber).cEBTCardList(0)

        End If

        If cardOnly IsNot Nothing Then
            If (cardOnly.cEBTCardTransactionList.Count > 0) Then
                ' Element 0 is treated as the latest transaction, so the list's order decides
                ' which transaction is checked.
                Dim lastTransaction As cEBTCardTransaction = cardOnly.cEBTCardTransactionList(0)

                ' A card with no family ID, or an empty one, counts as unassigned and goes through
                ' the local agency check.
                If (Nullable.Compare(cardOnly.IncF_ID, Guid.Empty) = 0 OrElse cardOnly.IncF_ID Is Nothing) Then

                    ' Error 10116 is shown when the last transaction has no local agency.
                    If (Nullable.Compare(lastTransaction.LA_ID, Guid.Empty) = 0 OrElse lastTransaction.LA_ID Is Nothing) Then
                        Dim errMsg As cErrorMessage = errorMessageService.GetErrorMessage(10116)
                        MessageBox.Show(errMsg.PublicErrorCd.ToString() & " " & errMsg.PublicErrorDc, "Initial SetUp", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ElseIf Not (Nullable.Compare(lastTransaction.LA_ID, currentFamilyClinic.LAID) = 0 AndAlso (lastTransaction.EBTTransactionTypeCd.Trim.ToLower.Contains("rec") OrElse lastTransaction.EBTTransactionTypeCd.Trim.ToLower.Contains("radd"))) Then
                        'Local Agency Case
                        Dim errMsg As cErrorMessage = errorMessageService.GetErrorMessage(10116)
                        ' Error 10116 is shown unless the last transaction's agency equals the
                        ' clinic's LAID and its trimmed, lower-cased type code contains "rec" or
                        ' "radd".
                        MessageBox.Show(errMsg.PublicErrorCd.ToString() & " " & errMsg.PublicErrorDc, "Initial SetUp", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Else
                        If (Not (_currentIncomeFamily Is Nothing)) AndAlso (Nullable.Compare(cardOnly.IncF_ID, Guid.Empty) = 0 OrElse cardOnly.IncF_ID Is Nothing) Then
                            ' Claims the unassigned card for the current family in memory by
                            ' setting IncF_ID on the card object.
                            cardOnly.IncF_ID = _currentIncomeFamily.ID
                        End If
                        bReturn = True
                    End If
                Else
                    ' An assigned card passes only when its family ID equals the current family's
                    ' ID. Otherwise error 10115 reports that the card belongs to another family.
                    If (Not (_currentIncomeFamily Is Nothing)) AndAlso cardOnly.IncF_ID <> _currentIncomeFamily.ID Then
                        'card belongs to another family
                        Dim errMsg As cErrorMessage = errorMessageService.GetErrorMessage(10115)
                        MessageBox.Show(errMsg.PublicErrorCd.ToString() & " " & errMsg.PublicErrorDc, "Initial SetUp", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    Else
                        bReturn = True
                    End If
                End If

            End If
        Else
            ' Shown when neither the active card nor the lookup produced a card record.
            MessageBox.Show("This card doesn't exist in the system", "Initial SetUp", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        Return bReturn
    End Function

#End Region

    ''' <summary>
    ''' Returns Guid.Empty when no container matches, so callers must test for Empty rather than
    ''' expect an exception.
    ''' </summary>
    Private Function GetContainerID(ByVal ctg As Integer, ByVal subCtg As Integer) As Guid

        Dim returnValue As Guid = Guid.Empty

        Dim contReadonly = GetContainerFromCategory(ctg, subCtg)

        If Not contReadonly Is Nothing Then

            returnValue = contReadonly.ID
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Returns Nothing when _foodRulesService is Nothing or nothing matches. The query is a cross
    ''' join of containers, products and food categories. It keeps a container only if its product
    ''' exists and that product's code appears among the food categories, and only if its category
    ''' and subcategory both match.
    ''' </summary>
    Private Function GetContainerFromCategory(ByVal category As Integer, ByVal subcategory As Integer) As cProdContainerReadOnly

        Dim contReadonly As cProdContainerReadOnly = Nothing

        If (Not _foodRulesService Is Nothing) Then

            Dim containersUnfiltered As ClientList(Of cProdContainerReadOnly) = _foodRulesService.GetContainers(False, False)

            Dim prods As ClientList(Of cProductReadOnly) = _foodRulesService.GetProducts(False, True)
            Dim fCats As ClientList(Of cFoodCategoryReadOnly) = _foodRulesService.GetFoodCategories(False, True)


            Dim prodCont = From cont As cProdContainerReadOnly In containersUnfiltered _
                           From prod As cProductReadOnly In prods _
                           From foodCat As cFoodCategoryReadOnly In fCats _
                           Where (prod.ID = cont.ProdID) AndAlso foodCat.ProductCode = prod.ProductCode _
                               AndAlso cont.Category = category AndAlso cont.SubCategory = subcategory _
                           Select cont

            ' The query runs lazily and stops at the first match in list order. Duplicate rows,
            ' such as several food categories sharing one product code, therefore do no harm.
            contReadonly = prodCont.FirstOrDefault
        End If

        Return contReadonly


    End Function
End Class
