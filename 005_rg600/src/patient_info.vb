''' <summary>
''' Holds patient demographics as Byte fields, so age, height and weight must each fit 0 to 255. The
''' defaults are 0, MALE and NO_MEDICATION.
''' </summary>
Public Class patient_info
    Public age_years As Byte = 0
    Public gender As GENDER_ENUM = GENDER_ENUM.MALE
    Public height_cm As Byte = 0
    Public weight_kg As Byte = 0
    Public medication As MEDICINE_ENUM = MEDICINE_ENUM.NO_MEDICATION 'digitalis, etc

    Public Enum GENDER_ENUM As Byte
        MALE = 0
        FEMALE = 1
    End Enum

    Public Enum MEDICINE_ENUM As Byte
        NO_MEDICATION = 0
        DIGITALIS = 1
        OTHER_DRUGS_OR_UNKNOWN_DRUGS = 2
    End Enum

End Class
