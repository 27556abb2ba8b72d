Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace Licensing

''' <remarks>It will be used to validate the Registration record according to the edition</remarks>
<ComVisible(False)>
<Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Public Enum ActivationDirectives
    ''' <summary>
    ''' There are no explicit values: ACT is 0 and TRF is 1.
    ''' </summary>
    ACT
    TRF
End Enum

''' <summary>
''' List of Editions
''' </summary>
''' <remarks></remarks>
<ComVisible(False), TypeConverter(GetType(Converters.ResourceEnumConverter))>
<Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Public Enum Editions
    ''' <summary>
    ''' Evaluation is the only zero member, so an unset Editions value reads as Evaluation. The
    ''' other values have the top bit set and are negative Integers.
    ''' </summary>
    <Description("EVL")> Evaluation = 0    'no license key
    <Description("PRO")> Professional = &HFFFF7FFF
    <Description("DEV")> Developer = &HFFFF7FEF
    <Description("OEM")> OEM = &HFFFF7F00
End Enum

''' <summary>
''' List of License modes
''' </summary>
''' <remarks></remarks>
<ComVisible(False)>
<Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Public Enum LicenseModes
    ''' <summary>
    ''' The values are implicit: 0, 1 and 2 in this order.
    ''' </summary>
    ValidLicense   'license is validated
    InvalidLicense  'license could not be validated
    TrialLicense   'no licnese key or activated
End Enum

''' <summary>
''' List of Questions to be answered during Activation or Transfer
''' </summary>
''' <remarks></remarks>
<ComVisible(False), TypeConverter(GetType(Converters.ResourceEnumConverter))>
<Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Public Enum ActivationQuestions
    ''' <summary>
    ''' Numbering starts at 1, so 0 matches no question.
    ''' </summary>
    MothersName = 1
    PetsName = 2
    BirthPlace = 3
    Teacher = 4
    Historical = 5
End Enum

''' <summary>
''' List of Activation Codes
''' </summary>
''' <remarks>These are the reponses received in an Activation call to server.</remarks>
<ComVisible(False), TypeConverter(GetType(Converters.ResourceEnumConverter))>
<Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Public Enum LicenseActivation As Byte
    ''' <summary>
    ''' Each member's suffix equals its decimal value, e.g. Response_11 = &amp;HB = 11 and
    ''' Response_20 = &amp;H14 = 20. All values fit the Byte base.
    ''' </summary>
    Activate_01 = 1     'Activate will be performed offline
    Activate_02 = 2     'Activate will be performed online
    Activate_03 = 3     '- finalize code
    Transfer_06 = &H6   'Transfer will be performed offline
    Transfer_07 = &H7    'Transfer will be performed online
    Response_11 = &HB
    Response_12 = &HC
    Response_13 = &HD
    Response_14 = &HE
    Response_15 = &HF
    Response_16 = &H10
    Response_17 = &H11
    Response_18 = &H12
    Response_19 = &H13
    Response_20 = &H14
End Enum

''' <summary>
''' Private enumeration matching the LicTypes registry type
''' </summary>
''' <remarks></remarks>
<Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Friend Enum RegTypeFlags As Byte
    ''' <summary>
    ''' There is one bit per flag. TypReserved = 1 &lt;&lt; 7 = 128 is the highest bit that fits in
    ''' a Byte.
    ''' </summary>
    TypActivate = 1 << 0         'activate not allowed
    TypValidate = 1 << 1         'validate not allowed
    TypLock = 1 << 2             'transfer not allowed
    Typ1Week = 1 << 3            'Temporary license of 1 week
    Typ2Week = 1 << 4            'Temporary license of 2 weeks
    Typ1Month = 1 << 5           'Temporary license of 1 month
    Typ2Month = 1 << 6           'Temporary license of 2 months
    TypReserved = 1 << 7
End Enum

''' <summary>
''' Private enumeration matching the Edition registry type
''' </summary>
''' <remarks></remarks>
<Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Friend Enum RegEditionFlag As Byte
    ''' <summary>
    ''' These use the same Byte layout, with Reserved on the top bit (128).
    ''' </summary>
    Navigator = 1 << 0         'add navigator
    Automation = 1 << 1         'add automation
    Batch = 1 << 2             'add batch process
    Reserved = 1 << 7
End Enum

''' <summary>
''' Private enumeration matching the LicTypeCodes registry type
''' </summary>
''' <remarks></remarks>
<Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Friend Enum RegTypes As Byte
    ''' <summary>
    ''' Worked values: Perpetual = 1+2+128 = 131 (&amp;H83), Temporary2Week = 1+2+4+16+128 = 151,
    ''' Temporary1Month = 167 and Temporary2Month = 199. Only Perpetual leaves TypLock clear.
    ''' </summary>
    Perpetual = RegTypeFlags.TypActivate Or RegTypeFlags.TypValidate Or RegTypeFlags.TypReserved
    Temporary2Week = RegTypeFlags.TypActivate Or RegTypeFlags.TypValidate Or RegTypeFlags.TypLock Or RegTypeFlags.Typ2Week Or RegTypeFlags.TypReserved
    Temporary1Month = RegTypeFlags.TypActivate Or RegTypeFlags.TypValidate Or RegTypeFlags.TypLock Or RegTypeFlags.Typ1Month Or RegTypeFlags.TypReserved
    Temporary2Month = RegTypeFlags.TypActivate Or RegTypeFlags.TypValidate Or RegTypeFlags.TypLock Or RegTypeFlags.Typ2Month Or RegTypeFlags.TypReserved
    ''' <summary>
    ''' Expired = 127 (&amp;H7F). It sets every bit except TypReserved, which every other member
    ''' sets.
    ''' </summary>
    Expired = 1 << 0 Or 1 << 1 Or 1 << 2 Or 1 << 3 Or 1 << 4 Or 1 << 5 Or 1 << 6
End Enum

''' <summary>
''' Private enumeration matching the LicEdtCodes registry type
''' </summary>
''' <remarks></remarks>
<Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Friend Enum RegEditions As Byte
    <Description("None/Trial")> Trial = 0
    ''' <summary>
    ''' Pro = 1 Or 128 = 129, Dev = 131 and OEM = 133. Every edition except Trial sets both
    ''' Navigator and Reserved.
    ''' </summary>
    <Description("Professional")> Pro = RegEditionFlag.Navigator Or RegEditionFlag.Reserved
    <Description("Developer")> Dev = RegEditionFlag.Automation Or RegEditionFlag.Navigator Or RegEditionFlag.Reserved
    <Description("OEM")> OEM = RegEditionFlag.Batch Or RegEditionFlag.Navigator Or RegEditionFlag.Reserved
End Enum


''' <summary>
''' Private enumeration matching the HostTypes registry type
''' </summary>
''' <remarks></remarks>
<Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Friend Enum RegHostTypes
    ''' <summary>
    ''' These form a plain sequence starting at 1, not bit flags like RegInstallFlags.
    ''' </summary>
    Local = 1
    Network = 2
    Domain = 3
    Azure = 4
End Enum

''' <summary>
''' Private enumeration matching the Installation registry type
''' </summary>
''' <remarks></remarks>
<Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Friend Enum RegInstallFlags As Byte
    InsLocal = 1 << 0         'Local installation
    InsServer = 1 << 1        'Server/Network installation
    InsVirtual = 1 << 2        'Virtual installation
    InsPerUser = 1 << 3
    InsDomain = 1 << 5        'domain
    InsAzure = 1 << 6
    InsReserved = 1 << 7
End Enum

''' <summary>
''' Private enumeration matching the LicTypeCodes registry type
''' </summary>
''' <remarks></remarks>
<Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Friend Enum RegInstalls As Byte
    ''' <summary>
    ''' Values: Local 129, Server 130, LocalVirtual 133, ServerVirtual 134, ServerUserVirtual 142,
    ''' LocalDomain 165, ServerDomain 166, LocalAzure 197. The Domain and Azure members always
    ''' include InsVirtual.
    ''' </summary>
    <Description("Local")> Local = RegInstallFlags.InsLocal Or RegInstallFlags.InsReserved
    <Description("Network")> Server = RegInstallFlags.InsServer Or RegInstallFlags.InsReserved
    <Description("Local (Virtual)")> LocalVirtual = RegInstallFlags.InsLocal Or RegInstallFlags.InsVirtual Or RegInstallFlags.InsReserved
    <Description("Network (Virtual)")> ServerVirtual = RegInstallFlags.InsServer Or RegInstallFlags.InsVirtual Or RegInstallFlags.InsReserved
    <Description("Network (User)")> ServerUserVirtual = RegInstallFlags.InsServer Or RegInstallFlags.InsPerUser Or RegInstallFlags.InsVirtual Or RegInstallFlags.InsReserved
    <Description("Local (Domain)")> LocalDomain = RegInstallFlags.InsLocal Or RegInstallFlags.InsVirtual Or RegInstallFlags.InsDomain Or RegInstallFlags.InsReserved
    <Description("Network (Domain)")> ServerDomain = RegInstallFlags.InsServer Or RegInstallFlags.InsVirtual Or RegInstallFlags.InsDomain Or RegInstallFlags.InsReserved
    <Description("Local (Azure)")> LocalAzure = RegInstallFlags.InsLocal Or RegInstallFlags.InsVirtual Or RegInstallFlags.InsAzure Or RegInstallFlags.InsReserved
End Enum

<Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Friend Enum RegReleases As Byte
    ''' <summary>
    ''' The numeric value equals the release number, 11.
    ''' </summary>
    <Description("11.*")> Release11 = 11
End Enum

End Namespace
