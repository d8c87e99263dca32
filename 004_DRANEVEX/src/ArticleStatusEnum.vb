' Article statuses, implicitly numbered 0 (Active) to 3 (Blocked), via LocalizedEnumConverter.
Imports System.ComponentModel
<TypeConverter(GetType(LocalizedEnumConverter))>
Public Enum ArticleStatusEnum
    Active
    Passive
    Expired
    Blocked
End Enum
