' Stand-in for the maker's RALNETEC.DataAccess.clsSystemErrorMessage: the error numbers that
' ObjectCategory reads, each the code of ModVariables.GetErrorMessage whose text says the same.
Namespace RALNETEC.DataAccess
    Public Class clsSystemErrorMessage
        Public Enum enuErrorNumber
            eSysGeneralerror = 1
            CATEGORY_LOCATIONID_FK = 2
            CATEGORY_ORGID_FK = 3
            CATEGORY_NAME_UK = 5
            CATEGORY_SHORTNAME_UK = 6
            CATEGORY_PARENT_ID_FK = 8
            CATEGORYMAP_DEPTID_FK = 9
            ERRFK_OBJECTCATEGORY_OBJECTCATEGORY = 27
            ERRFK_OBJECTCATEGORY_RECORD_LOCATION = 38
        End Enum
    End Class
End Namespace
