Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace FoodRuleController.Interface.Services

    ''' <summary>
    ''' The food rules: food categories, their products (subcategories) and the products'
    ''' containers. activeOnly True leaves out what is not in force today; useCache False reads
    ''' the rules afresh rather than from the cache.
    ''' </summary>
    Public Interface IFoodRuleService

        Function GetContainers(ByVal activeOnly As Boolean, ByVal useCache As Boolean) As ClientList(Of cProdContainerReadOnly)
        Function GetFoodCategories(ByVal activeOnly As Boolean, ByVal useCache As Boolean) As ClientList(Of cFoodCategoryReadOnly)
        Function GetProducts(ByVal activeOnly As Boolean, ByVal useCache As Boolean) As ClientList(Of cProductReadOnly)
    End Interface

End Namespace
