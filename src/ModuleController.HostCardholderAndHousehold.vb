' Builds the cardholder and household records sent to the EBT host from a benefit family and the
' income family that marks the economic unit. There are two sets of builders: one returns
' cCardholderPerson and Xerox.cHousehold, and the other (EBT online) returns cCardHolder and
' CDP.cHousehold. Each builder picks the first current foster child in the economic unit as the
' person, or falls back to the endorser. Birth-date handling depends on the class field
' _emulatorSubDir being "CDP". The household builders and the EBT online cardholder builder return
' Nothing when no mailing or primary address exists, so callers must handle a missing result.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.EBTHostController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Partial Public Class ModuleController
    Inherits WorkItemController

#Region ".  Properties  ."

#End Region

#Region ".  Methods  ."

#Region ".  create payload  ."

    ''' <summary>
    ''' Builds a cardholder person from the first foster child among the current participants in the
    ''' economic unit, or from the endorser if there is none. Names are trimmed but not limited in
    ''' length here, unlike in CreateEBTOnlineCardHolder.
    ''' </summary>
    Private Function CreateCardHolderPerson(ByVal benefitFam As cBenefitFamily, ByVal incomeFam As cIncomeFamily) As cCardholderPerson

        Dim cardHolderPerson As New cCardholderPerson

        '**** initialize things ****
        Dim firstName As String = String.Empty
        Dim lastName As String = String.Empty
        Dim middleInitial As String = String.Empty
        ' If the person has no BirthDt, bd keeps the DateTime default (year 1, January 1), and
        ' that value is sent as DateOfBirth.
        Dim bd As DateTime = Nothing

        '**** set the names ****
        Dim person As cFamilyMember = Nothing
        ' Only the first foster child in list order is used, so the order of participants decides
        ' which child wins when there are several.
        Dim participants As ClientList(Of cParticipant) = benefitFam.GetCurrentParticipantsWithinEconmicUnit(incomeFam)
        For Each pt As cParticipant In participants
            If pt.IsFosterChild Then
                person = pt.FamilyMember
                Exit For
            End If
        Next
        ' The chosen person's FirstName and LastName must not be Nothing, because Trim is called
        ' on them.
        If (person Is Nothing) Then person = benefitFam.Endorser
        firstName = person.FirstName.Trim()
        lastName = person.LastName.Trim()
        middleInitial = person.MiddleName

        '**** set birthdate ****
        If (person.BirthDt.HasValue()) Then
            '**** start of SRVC 2558 ****
            If (_emulatorSubDir = "CDP") Then
                ' In CDP mode, the saved offset value's clock time is preferred, which keeps any
                ' time of day. Other hosts use the date-only value, or the date part of BirthDt.
                If person.BirthDtAsSaved.HasValue Then
                    bd = person.BirthDtAsSaved.Value.DateTime
                Else
                    bd = person.BirthDt.Value.DateTime
                End If
            Else
                If person.BirthDtDate.HasValue Then
                    bd = person.BirthDtDate.Value
                Else
                    bd = person.BirthDt.Value.Date
                End If
            End If
            '**** end of SRVC 2558 ****
        End If

        '**** add suffix if necessary ****
        If Not String.IsNullOrWhiteSpace(person.LastNameSuffix) Then
            ' The suffix is added after the trim and is not trimmed itself. For example, "Smith"
            ' with suffix "JR" becomes "Smith, JR".
            lastName = lastName & ", " & person.LastNameSuffix
        End If

        '**** set middle initial ****
        If Not (String.IsNullOrWhiteSpace(middleInitial)) Then
            ' Takes the first character of the untrimmed middle name, so "Marie" gives "M". The
            ' whitespace check keeps Substring from running on an empty string.
            middleInitial = middleInitial.Substring(0, 1)
        End If

        '**** set the emailaddress ****
        Dim emailAddress As String = String.Empty
        ' The email stays an empty string when the family has no address on file.
        If Not benefitFam.EmailAddress Is Nothing Then
            emailAddress = benefitFam.EmailAddress.Trim()
        End If

        '***** create the cardholder person object ****
        If (_emulatorSubDir = "CDP") Then
            ' CDP receives bd as resolved, including any time of day. Other hosts receive only the
            ' date at midnight, so a 13:00 time is dropped.
            cardHolderPerson.DateOfBirth = bd
        Else
            cardHolderPerson.DateOfBirth = bd.Date
        End If

        cardHolderPerson.EmailAddress = emailAddress
        cardHolderPerson.FirstName = firstName
        cardHolderPerson.LastName = lastName
        cardHolderPerson.MiddleInitial = middleInitial

        Return cardHolderPerson
    End Function

    ''' <summary>
    ''' Builds the EBT online cardholder. It also keeps the chosen participant record so its sex
    ''' code can be sent as Gender, and it needs a mailing or primary address, returning Nothing
    ''' without one.
    ''' </summary>
    Private Function CreateEBTOnlineCardHolder(ByVal benefitFam As cBenefitFamily, ByVal incomeFam As cIncomeFamily) As cCardHolder
        Dim cardHolder As New cCardHolder

        '*** Get fist name and last name of Fosterchild if pressent otherwise Parent
        Dim participent As cParticipant = Nothing
        Dim firstName As String = String.Empty
        Dim lastName As String = String.Empty
        Dim middleInitial As String = String.Empty
        Dim birthDt As DateTime = Nothing

        Dim person As cFamilyMember = Nothing

        Dim participants As ClientList(Of cParticipant) = benefitFam.GetCurrentParticipantsWithinEconmicUnit(incomeFam)
        ' The first foster child ends the search. Until one is found, the endorser's own
        ' participant record is kept, so its sex code is sent as Gender with the endorser as
        ' cardholder.
        For Each pt As cParticipant In participants
            If pt.IsFosterChild Then
                person = pt.FamilyMember

                participent = pt
                Exit For
            ElseIf pt.FamilyMember Is benefitFam.Endorser Then
                participent = pt
                person = benefitFam.Endorser
            End If
        Next

        '**** assume person is endorser there is no foster child ****
        If (person Is Nothing) Then person = benefitFam.Endorser

        firstName = person.FirstName.Trim()
        lastName = person.LastName.Trim()
        middleInitial = person.MiddleName
        ' Trimmed names longer than 20 characters are cut to their first 20; a 23-character last
        ' name loses its last 3 characters. The suffix is not part of LastName here, so it does
        ' not count toward this limit.
        If Not (String.IsNullOrWhiteSpace(firstName)) Then
            If (firstName.Length > 20) Then firstName = firstName.Substring(0, 20)
        End If
        If Not (String.IsNullOrWhiteSpace(lastName)) Then
            If (lastName.Length > 20) Then lastName = lastName.Substring(0, 20)
        End If

        'Format date as ccyy-mm-dd
        If person.BirthDt.HasValue Then
            '**** start of SRVC 2558 ****
            If (_emulatorSubDir = "CDP") Then
                If person.BirthDtAsSaved.HasValue Then
                    birthDt = person.BirthDtAsSaved.Value.DateTime
                Else
                    birthDt = person.BirthDt.Value.DateTime
                End If
            Else
                If person.BirthDtDate.HasValue Then
                    birthDt = person.BirthDtDate.Value
                Else
                    birthDt = person.BirthDt.Value.Date
                End If
            End If
            '**** end of SRVC 2558 ****
        End If

        'Truncate Middle to First Letter
        If (Not String.IsNullOrWhiteSpace(middleInitial)) Then
            middleInitial = middleInitial.Substring(0, 1)
        End If

        Dim emailAddress As String = String.Empty
        If Not (benefitFam.EmailAddress Is Nothing) Then
            emailAddress = benefitFam.EmailAddress.Trim()
        End If

        'Get Mailing address from benefit fam
        Dim addresses = From a In benefitFam.CurrentAddresses Where a.AddressTypeCd.Trim() = "M" Select a
        Dim mailingAddr = (From a In addresses Select a).FirstOrDefault
        If (mailingAddr Is Nothing) Then
            '**** check if there is a primary adress ****
            addresses = From a In benefitFam.CurrentAddresses Where a.AddressTypeCd.Trim() = "P" Select a
            mailingAddr = (From a In addresses Select a).FirstOrDefault
        End If
        If (mailingAddr Is Nothing) Then
            ' Without a usable address, no cardholder is built at all.
            Return Nothing
        End If

        'Determine If Investigator Address
        Dim doNotMailIn As Boolean = False
        ' A DoNotMailIn value of Nothing is treated the same as False.
        If benefitFam.DoNotMailIn.HasValue AndAlso benefitFam.DoNotMailIn = True Then
            doNotMailIn = True
        End If

        ' The do-not-mail flag goes with the chosen address to CreateEBTOnlineAddress.
        cardHolder.CardholderMailingAddress = CreateEBTOnlineAddress(mailingAddr, doNotMailIn)

        cardHolder.CardholderPerson = New cHouseholdPerson
        '**** start of SRVC 2558 ****
        If (_emulatorSubDir = "CDP") Then
            cardHolder.CardholderPerson.DateOfBirth = birthDt
        Else
            cardHolder.CardholderPerson.DateOfBirth = birthDt.Date
        End If
        '**** end of SRVC 2558 ****
        cardHolder.CardholderPerson.EmailAddress = emailAddress

        cardHolder.CardholderPerson.FirstName = firstName
        cardHolder.CardholderPerson.LastName = lastName
        cardHolder.CardholderPerson.MiddleInitial = middleInitial

        ' LanguageCd is class state. Only the exact value "SPAN" maps to "spa"; any other value,
        ' including Nothing, gives "eng".
        If LanguageCd = "SPAN" Then
            cardHolder.CardholderPerson.LanguageCode = "spa"
        Else
            cardHolder.CardholderPerson.LanguageCode = "eng"
        End If

        ' Gender stays unset when neither a foster child nor the endorser is a participant here.
        If Not participent Is Nothing Then
            ' SexCd is trimmed, so it must not be Nothing for the chosen participant.
            cardHolder.CardholderPerson.Gender = participent.SexCd.Trim()
        End If

        'added for SRVC-1535
        cardHolder.CardholderPerson.Suffix = person.LastNameSuffix

        Return cardHolder
    End Function

    ''' <summary>
    ''' Builds the Xerox household with type "H", or "C" when the family has a non-blank
    ''' InvestigatorCd. It returns Nothing when there is no mailing or primary address, or when
    ''' CreateHeadOfHousehold returns Nothing.
    ''' </summary>
    Private Function CreateHousehold(ByVal benefitFam As cBenefitFamily, ByVal incomeFam As cIncomeFamily, ByVal status As String) As Xerox.cHousehold


        Dim household As New Xerox.cHousehold
        'Get Mailing address from benefit fam & Determine If Investigator Address
        Dim isInvestAddress As Boolean = Not String.IsNullOrWhiteSpace(benefitFam.InvestigatorCd)
        ' The investigator code sets only the household type; do-not-mail is passed separately to
        ' the address builder.
        Dim householdTypCd As String = "H"
        Dim addresses = From a In benefitFam.CurrentAddresses Where a.AddressTypeCd.Trim() = "M" Select a
        Dim mailingAddr = (From a In addresses Select a).FirstOrDefault
        If (mailingAddr Is Nothing) Then
            '**** check if there is a primary adress ****
            addresses = From a In benefitFam.CurrentAddresses Where a.AddressTypeCd.Trim() = "P" Select a
            mailingAddr = (From a In addresses Select a).FirstOrDefault
        End If
        If (mailingAddr Is Nothing) Then
            Return Nothing
        End If

        If isInvestAddress Then
            householdTypCd = "C"
        End If

        Dim doNotMailIn As Boolean = False
        If benefitFam.DoNotMailIn.HasValue AndAlso benefitFam.DoNotMailIn = True Then
            doNotMailIn = True
        End If

        'Assign Household Head
        Dim headOfHousehold As cHeadOfHouseholdPerson = CreateHeadOfHousehold(benefitFam, incomeFam)
        ' The head of household is checked before the address object is built, so a missing head
        ' stops the build before any address work.
        If (headOfHousehold Is Nothing) Then
            Return Nothing
        End If
        'Assign Household Mailing Address
        Dim mailingAddress As cMailingAddress = CreateAddress(mailingAddr, doNotMailIn)
        'Assign Household Values
        household.HeadOfHouseholdPerson = headOfHousehold
        household.HouseholdMailingAddress = mailingAddress
        ' HouseholdID is the economic unit number as text. The status argument is copied through
        ' unchanged.
        household.HouseholdID = incomeFam.EconomicUnitNr.ToString
        household.HouseholdStatusCode = status
        household.HouseholdTypeCode = householdTypCd


        Return household
    End Function


    ''' <summary>
    ''' Builds the CDP household in the same order as CreateHousehold. The differences are that an
    ''' investigator family gets type "O", and the head and address come from the EBT online
    ''' builders.
    ''' </summary>
    Private Function CreateEBTOnlineHousehold(ByVal benefitFam As cBenefitFamily, ByVal incomeFam As cIncomeFamily, ByVal status As String) As CDP.cHousehold



        Dim household As New CDP.cHousehold
        'Get Mailing address from benefit fam & Determine If Investigator Address
        Dim isInvestAddress As Boolean = Not String.IsNullOrWhiteSpace(benefitFam.InvestigatorCd)
        Dim householdTypCd As String = "H"
        Dim addresses = From a In benefitFam.CurrentAddresses Where a.AddressTypeCd.Trim() = "M" Select a
        Dim mailingAddr = (From a In addresses Select a).FirstOrDefault
        If (mailingAddr Is Nothing) Then
            '**** check if there is a primary adress ****
            addresses = From a In benefitFam.CurrentAddresses Where a.AddressTypeCd.Trim() = "P" Select a
            mailingAddr = (From a In addresses Select a).FirstOrDefault
        End If
        If (mailingAddr Is Nothing) Then
            Return Nothing
        End If

        If isInvestAddress Then
            householdTypCd = "O"
        End If

        Dim doNotMailIn As Boolean = False
        If benefitFam.DoNotMailIn.HasValue AndAlso benefitFam.DoNotMailIn = True Then
            doNotMailIn = True
        End If

        'Assign Household Head
        Dim headOfHousehold As cHouseholdPerson = CreateEBTOnlineHeadOfHousehold(benefitFam, incomeFam)
        If (headOfHousehold Is Nothing) Then
            Return Nothing
        End If
        'Assign Household Mailing Address
        Dim mailingAddress As cMailingAddress = CreateEBTOnlineAddress(mailingAddr, doNotMailIn)
        'Assign Household Values
        household.HeadOfHouseholdPerson = headOfHousehold
        household.HouseholdMailingAddress = mailingAddress
        ' Both household builders use the same economic unit number as the ID, so one unit maps to
        ' one household ID on either host.
        household.HouseholdID = incomeFam.EconomicUnitNr.ToString
        household.HouseholdStatusCode = status
        household.HouseholdTypeCode = householdTypCd


        Return household

    End Function

#End Region

#End Region


End Class
