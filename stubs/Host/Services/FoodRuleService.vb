' Stand-in for the food rule module's service: reads the food categories, products and their
' containers from foodrules.xml in the host data folder.
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace Host

    ''' <summary>
    ''' The food rules of foodrules.xml: category elements, and product elements that name their
    ''' category by FC_ID and hold their containers in cProdContainerReadOnlyList. A product
    ''' takes CategoryNr and ProductCode from its category; a container takes its product and
    ''' category IDs and numbers from its product. The file is read on every call, so there is
    ''' no cache to bypass.
    ''' </summary>
    Public Class FoodRuleService
        Implements IFoodRuleService

        Private Const DataFile As String = "foodrules.xml"

        Public Function GetContainers(ByVal activeOnly As Boolean, ByVal useCache As Boolean) As ClientList(Of cProdContainerReadOnly) Implements IFoodRuleService.GetContainers
            Return ToClientList(GetProducts(activeOnly, useCache).SelectMany(Function(product) product.cProdContainerReadOnlyList))
        End Function

        Public Function GetFoodCategories(ByVal activeOnly As Boolean, ByVal useCache As Boolean) As ClientList(Of cFoodCategoryReadOnly) Implements IFoodRuleService.GetFoodCategories
            Return ToClientList(HostData.Load(Of cFoodCategoryReadOnly)(DataFile, "category") _
                                .Where(Function(category) Not activeOnly OrElse InForce(category.EffectiveDt, category.EndDt)))
        End Function

        Public Function GetProducts(ByVal activeOnly As Boolean, ByVal useCache As Boolean) As ClientList(Of cProductReadOnly) Implements IFoodRuleService.GetProducts
            Dim categories As List(Of cFoodCategoryReadOnly) = HostData.Load(Of cFoodCategoryReadOnly)(DataFile, "category")
            Dim products As List(Of cProductReadOnly) = HostData.Load(Of cProductReadOnly)(DataFile, "product")

            For Each product As cProductReadOnly In products
                Dim category As cFoodCategoryReadOnly = categories.First(Function(c) c.ID = product.FC_ID)
                product.CategoryNr = category.CategoryNr
                product.ProductCode = category.ProductCode
                For Each container As cProdContainerReadOnly In product.cProdContainerReadOnlyList
                    container.Prod_ID = product.ID
                    container.ProdID = product.ID
                    container.FoodCategoryID = category.ID
                    container.Category = category.CategoryNr
                    container.SubCategory = product.SubCategoryNr
                Next
            Next

            Return ToClientList(products.Where(Function(product) Not activeOnly OrElse InForce(product.EffectiveDt, product.EndDt)))
        End Function

        ''' <summary>True when today lies between the two dates.</summary>
        Private Function InForce(ByVal effectiveDt As DateTimeOffset, ByVal endDt As DateTimeOffset) As Boolean
            Return effectiveDt.Date <= Date.Today AndAlso endDt.Date >= Date.Today
        End Function

    End Class

End Namespace
