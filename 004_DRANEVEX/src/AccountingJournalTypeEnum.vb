' Enumerates accounting journal kinds, with None fixed at 0; string conversion of values goes
' through LocalizedEnumConverter.
Imports System.ComponentModel
<TypeConverter(GetType(LocalizedEnumConverter))>
Public Enum AccountingJournalTypeEnum
    None = 0

    ''' <summary>
    ''' Every member after None is numbered implicitly, so this one is 1 and each following one adds
    ''' 1; inserting or reordering a member shifts all later values.
    ''' </summary>
    VismaGlobal
    MultiSoft
    VismaBusiness
    DISystemer
    Mamut
    Zirius
    Duett
    InfoEasy
    ALTALIO
    VismaRubicon
    Axapta
    Scenario
    VBSpecial
    UniMicro
    BAS
    VismaAvendo
    n4bAX
    TFSevenOffice
    Ralrenor
    economic
    Formula
    Agro
    XLEDGER
    Sage50
    Matrix
    Tripletex
    VismaContracting
    VismaGlobalSwedish
    XLEDGER_AR10
    Ajour
    PowerOfficeGo
    Procountor
    Maritech
    Agresso
    VismaEnterprise
    SIE4
    VismaEAccounting
    UniMicroApi
    TripletexApi

    DuettEnterprise
    VismaDotNet
    UniDNB
    UniSR
    Fiken
    PowerOfficeGoApi
    VismaGlobalExtended
    WS_Voucher
    AgressoSpesial

    BusinessNXT
    UniEika
    UniSbSor
    TripletexNewApi
    Systima
    Akelius
    UniAzetsComplete
End Enum
