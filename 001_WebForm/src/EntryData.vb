''' <summary>
''' Carries the fields of one form entry. These are the name in kanji and in kana, and a birth date
''' as separate year, month and day strings. It also holds gender and occupation codes with their
''' display text, the postal code and address in parts, and phone numbers in three parts. Then come
''' two e-mail fields, the IP address and the session ID. GENDER may stay unset, while OCCUPATION
''' defaults to 0.
''' </summary>
Public Class EntryData
    Public Property IsBack As Boolean

    Public Property SEQ_ID As Integer

    Public Property KANJI_SEI As String
    Public Property KANJI_MEI As String
    Public Property KANA_SEI As String
    Public Property KANA_MEI As String
    Public Property BIRTH_DATE_YEAR As String
    Public Property BIRTH_DATE_MONTH As String
    Public Property BIRTH_DATE_DAY As String
    Public Property GENDER As Nullable(Of Integer)
    Public Property GENDER_TEXT As String
    Public Property ZIP1 As String
    Public Property ZIP2 As String
    Public Property ADDRESS1 As String
    Public Property ADDRESS2 As String
    Public Property ADDRESS3 As String
    Public Property ADDRESS4 As String
    Public Property TEL1 As String
    Public Property TEL2 As String
    Public Property TEL3 As String
    Public Property M_TEL1 As String
    Public Property M_TEL2 As String
    Public Property M_TEL3 As String
    Public Property E_MAIL As String
    Public Property E_MAIL2 As String
    Public Property OCCUPATION As Integer
    Public Property OCCUPATION_TEXT As String
    Public Property IP_ADDRESS As String
    Public Property SESSION_ID As String
    Public Property WatermarkNo As String
End Class
