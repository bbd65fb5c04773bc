Imports TALMEBEX.Infrastructure.Interface

Partial Public Class ModuleController
    Inherits WorkItemController

End Class
