Option Strict Off
Option Explicit On


Namespace EHF

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("DocumentBinaryObject", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class DocumentBinaryObjectType
        Inherits BinaryObjectType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("PaymentAmount", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class PaymentAmountType
        Inherits AmountType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("LineAmount", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class LineAmountType
        Inherits AmountType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("InvoiceAmount", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class InvoiceAmountType
        Inherits AmountType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("DebitAmount", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class DebitAmountType
        Inherits AmountType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("CreditAmount", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class CreditAmountType
        Inherits AmountType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("WeightMeasure", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class WeightMeasureType
        Inherits MeasureType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("VolumeMeasure", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class VolumeMeasureType
        Inherits MeasureType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("MinutesMeasure", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class MinutesMeasureType
        Inherits MeasureType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("LengthMeasure", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class LengthMeasureType
        Inherits MeasureType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("DegreesMeasure", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class DegreesMeasureType
        Inherits MeasureType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("EventCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class EventCodeType
        Inherits CodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>  _
    Partial Public Class UnitOfMeasureCodeType
        Inherits CodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(TypeName:="TransportModeCodeType", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("TransportModeCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class TransportModeCodeType1
        Inherits TransportModeCodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(TypeName:="TransportEquipmentTypeCodeType", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("TransportEquipmentTypeCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class TransportEquipmentTypeCodeType1
        Inherits TransportEquipmentTypeCodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ConditionCodeType))>  _
    Partial Public Class TransportationStatusCodeType
        Inherits CodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(TypeName:="SubstitutionStatusCodeType", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("SubstitutionStatusCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class SubstitutionStatusCodeType1
        Inherits SubstitutionStatusCodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>  _
    Partial Public Class PortCodeType
        Inherits CodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(TypeName:="PaymentMeansCodeType", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("PaymentMeansCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class PaymentMeansCodeType1
        Inherits PaymentMeansCodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(TypeName:="PackagingTypeCodeType", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("PackagingTypeCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class PackagingTypeCodeType1
        Inherits PackagingTypeCodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(MathematicOperatorCodeType))>  _
    Partial Public Class OperatorCodeType
        Inherits CodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(TypeName:="LongitudeDirectionCodeType", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("LongitudeDirectionCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class LongitudeDirectionCodeType1
        Inherits LongitudeDirectionCodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(TypeName:="LineStatusCodeType", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("LineStatusCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class LineStatusCodeType1
        Inherits LineStatusCodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(TypeName:="LatitudeDirectionCodeType", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("LatitudeDirectionCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class LatitudeDirectionCodeType1
        Inherits LatitudeDirectionCodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(TypeName:="DocumentStatusCodeType", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("DocumentStatusCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class DocumentStatusCodeType1
        Inherits DocumentStatusCodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(TypeName:="CurrencyCodeType", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("CurrencyCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class CurrencyCodeType1
        Inherits CurrencyCodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IdentificationCodeType))>  _
    Partial Public Class CountryIdentificationCodeType
        Inherits CodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")>  _
    Partial Public Class ContainerSizeTypeCodeType
        Inherits CodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(CardChipCodeType))>  _
    Partial Public Class ChipCodeType
        Inherits CodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(TypeName:="ChannelCodeType", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("ChannelCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class ChannelCodeType1
        Inherits ChannelCodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(TypeName:="AllowanceChargeReasonCodeType", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("AllowanceChargeReasonCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class AllowanceChargeReasonCodeType1
        Inherits AllowanceChargeReasonCodeType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("Zone", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class ZoneType
        Inherits TextType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("Unit", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class UnitType
        Inherits TextType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("Terms", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class TermsType
        Inherits TextType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("Reason", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class ReasonType
        Inherits TextType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("Nationality", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class NationalityType
        Inherits TextType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("Marks", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class MarksType
        Inherits TextType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("Mail", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class MailType
        Inherits TextType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("Instruction", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class InstructionType
        Inherits TextType
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"),  _
     System.Xml.Serialization.XmlRootAttribute("UnitQuantity", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2", IsNullable:=false)>  _
    Partial Public Class UnitQuantityType
        Inherits QuantityType
        
    End Class
    
End Namespace
