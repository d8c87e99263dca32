' The allergen flags and the diet of NutritionFact, stored as integers in the Allergens and Diet
' columns. A new fact has no allergen flags and the Omnivore diet.

<Flags>
<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum AllergensEnum
    None = 0
End Enum

<System.ComponentModel.TypeConverterAttribute(GetType(DRANEVEX.LocalizedEnumConverter))>
Public Enum DietEnum
    Omnivore
End Enum
