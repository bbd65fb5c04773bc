' Looks up food-rule and clinic data for the controller. Category and product names come from
' linear scans of the FoodCategories and AllProducts lists, while the container lookup queries the
' food-rules service again on each call. Clinic lookups go through the local agency service and
' turn its results into IDs, nullable values or a five-digit agency-plus-clinic number. Most
' lookups return zero, an empty string, Guid.Empty or Nothing when nothing matches.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.LAClinicCountiesController.Interface.Services
Imports TALMEBEX.LAClinicCountiesController.Interface.BusinessEntities

Partial Public Class ModuleController
    Inherits WorkItemController


#Region " Placeholder Entities for use and auto-refresh "

#Region " FoodRules Service Entities "

#Region " Lookup Data "

    ''' <summary>
    ''' Both outputs are reset to 0 first, so the caller gets 0/0 when the service is absent or the
    ''' container, its product or its food category is not found.
    ''' </summary>
    Private Sub GetCategoryFromContainer(containerID As Guid, ByRef category As Short, ByRef subCategory As Short)
        category = 0
        subCategory = 0

        If _foodRulesService IsNot Nothing Then
            Dim allContainers As ClientList(Of cProdContainerReadOnly)
            Dim products As ClientList(Of cProductReadOnly)
            Dim allFoodCategories As ClientList(Of cFoodCategoryReadOnly)

            allContainers = _foodRulesService.GetContainers(False, False)
            products = _foodRulesService.GetProducts(False, True)
            allFoodCategories = _foodRulesService.GetFoodCategories(False, True)
            ' Joins the container to its product and its food category. The category number comes
            ' from the food category and the subcategory number from the product. Only the first
            ' match is kept.
            Dim categoryAndSubcategory = (From container In allContainers
                               Where container.ID = containerID
                               From prod In products
                               Where prod.ID = container.Prod_ID
                               From foodCat In allFoodCategories
                               Where foodCat.ID = container.FoodCategoryID
                               Select New Tuple(Of Short, Short)(foodCat.CategoryNr, prod.SubCategoryNr)).FirstOrDefault

            If categoryAndSubcategory IsNot Nothing Then
                category = categoryAndSubcategory.Item1
                subCategory = categoryAndSubcategory.Item2
            End If

        End If
    End Sub

    ''' <summary>
    ''' Turns the category number into a food category ID through CurrentFoodCategoryID. It then
    ''' returns the name of the first product whose subcategory and FC_ID both match, or an empty
    ''' string.
    ''' </summary>
    Private Function GetProductDescription(ByVal ctg As Byte, ByVal subctg As Integer) As String

        Dim productDescription As String = String.Empty
        For Each product In AllProducts
            If subctg = product.SubCategoryNr AndAlso CurrentFoodCategoryID(ctg) = product.FC_ID Then
                productDescription = product.Name
                Exit For
            End If
        Next
        Return productDescription
    End Function

    ''' <summary>
    ''' The first food category with a matching number wins. Returns an empty string when none
    ''' matches.
    ''' </summary>
    Friend Function GetFoodCategoryDescription(ByVal ctgNr As Byte) As String
        Dim foodCategoryDescription As String = String.Empty
        For Each foodCategory In FoodCategories
            If foodCategory.CategoryNr = ctgNr Then
                foodCategoryDescription = foodCategory.Name
                Exit For
            End If
        Next
        Return foodCategoryDescription
    End Function

    ''' <summary>
    ''' Returns Guid.Empty when no food category has this number.
    ''' </summary>
    Friend Function CurrentFoodCategoryID(ByVal ctgNr As Byte) As Guid
        Dim ctgID As Guid = Guid.Empty
        For Each foodCategory In FoodCategories
            If foodCategory.CategoryNr = ctgNr Then
                ctgID = foodCategory.ID
                Exit For
            End If
        Next
        Return ctgID
    End Function

#End Region

#End Region

#Region " Local Agency Clinic Counties service "

    Friend Function GetClinicForClinicID(ByVal Cln_ID As Guid) As cClinicList
        Return _laService.GetClinic(Cln_ID)
    End Function

    ''' <summary>
    ''' Returns Nothing when the service gives back no clinic for the ID.
    ''' </summary>
    Friend Function GetLA_IDForClinicID(ByVal Cln_ID As Guid) As Guid?
        Dim laID As Guid? = Nothing
        Dim clinic As cClinicList = _laService.GetClinic(Cln_ID)
        If clinic IsNot Nothing Then
            laID = clinic.LA_ID
        End If
        Return laID
    End Function

    ''' <summary>
    ''' This overload is keyed by the integer clinic number and returns the clinic's FFLocalAgencyID
    ''' instead of its LA_ID Guid.
    ''' </summary>
    Friend Function GetLA_IDForClinicID(ByVal FFClinicID As Integer) As Integer?
        Dim iLaID As Integer? = Nothing
        Dim clinic As cClinicList = _laService.GetClinic(FFClinicID)
        If clinic IsNot Nothing Then
            iLaID = clinic.FFLocalAgencyID
        End If
        Return iLaID
    End Function

    ''' <summary>
    ''' Pads the agency number to two digits and the clinic number to three. For example, agency 7
    ''' and clinic 42 give "07" + "042" = "07042". Returns an empty string when the clinic is not
    ''' found.
    ''' </summary>
    Friend Function GetFFLAIDFFClinicIDInCRISFormat(ByVal FFClinicID As Integer) As String
        Dim sFFLAIDFFClinicID As String = String.Empty
        Dim clinic As cClinicList = _laService.GetClinic(FFClinicID)
        If clinic IsNot Nothing Then
            sFFLAIDFFClinicID = String.Concat(clinic.FFLocalAgencyID.ToString("00"), FFClinicID.ToString("000"))
        End If
        Return sFFLAIDFFClinicID
    End Function


    ''' <summary>
    ''' Splits the service's combined name on hyphens and spaces and reads the first two parts as
    ''' agency and clinic numbers. For example, "12-5 North" gives "12" and "5", so "12005" becomes
    ''' 12005. With "12 - 5", the second part is empty, so parsing fails and the result is 0. It
    ''' also returns 0 when there are fewer than two parts.
    ''' </summary>
    Private Function LocalAgencyClinic(clinicID As Guid) As Integer

        Dim fullClinicID As Integer = 0
        Dim fullClinicName As String = String.Empty
        fullClinicName = _laService.GetClinicIDLAIDClinicName(clinicID)
        Dim delimiters() As Char = {"-"c, " "c}
        Dim parts() As String = fullClinicName.Split(delimiters)
        If parts.Length >= 2 Then
            Dim laID As Integer = 0
            Dim clinicNr As Integer = 0
            If Integer.TryParse(parts(0), laID) AndAlso _
                Integer.TryParse(parts(1), clinicNr) Then
                fullClinicID = Convert.ToInt32(String.Concat(laID.ToString("00"), clinicNr.ToString("000")))
            End If
        End If
        Return fullClinicID
    End Function

#End Region

#End Region

End Class
