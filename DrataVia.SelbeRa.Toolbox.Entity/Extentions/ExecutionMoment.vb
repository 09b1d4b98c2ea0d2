' Names the before and after points of save, delete-by-key and get-by-key.
Namespace Extentions
  Public Enum ExecutionMoment
    BeforeSave
    AfterSave
    BeforeDeleteByPK
    AfterDeleteByPK
    BeforeGetByPK
    AfterGetByPK
  End Enum
End Namespace
