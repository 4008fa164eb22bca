''' <summary>
''' Packaging nests a Disposable_Items object, which holds one Boolean flag.
''' </summary>
Public Class Packaging
    Property disposable_items As Disposable_Items
End Class

Public Class Disposable_Items
    Property should_include As Boolean
End Class
