' Stand-in of the XL ERP's API (cdn_api) that does the work on the SQLite data file of the SQL Server
' stand-in: the info classes of the calls, with only the fields the program sets or reads.

Public Class XLLoginInfo_20202
    Public Wersja As Integer
    Public ProgramID As String
    Public Baza As String
    Public OpeIdent As String
    Public OpeHaslo As String
    Public TrybWsadowy As Integer
End Class

Public Class XLKontrahentInfo_20202
    Public Wersja As Integer
    Public Tryb As Integer
    Public GIDFirma As Integer
    Public NipE As String
    Public Akronim As String
    Public LimitTerminowy As Integer
    Public MaxLimitWart As String
    Public MaxDniPoTerminie As Integer
    Public Nazwa1 As String
    Public Nazwa2 As String
    Public Nazwa3 As String
    Public KodP As String
    Public Miasto As String
    Public Ulica As String
End Class

Public Class XLModyfikacjaKntSQLInfo_20202
    Public Wersja As Integer
    Public GIDFirma As Integer
    Public GIDNumer As Integer
    Public GIDTyp As Integer
    Public NazwaPola As String
    Public Wartosc As String
End Class

Public Class XLDokumentNagInfo_20202
    Public Wersja As Integer
    Public Tryb As Integer
    Public GIDFirma As Integer
    Public Rejestr As String
    Public Typ As Integer
    Public ZwrTyp As Integer
    Public Korekta As Integer
    Public Avista As Integer
    Public Akronim As String
    Public Data As Integer
    Public DataSpr As Integer
    Public DataVat As Integer
    Public RokVAT As Integer
    Public MiesiacVAT As Integer
    Public Rozliczac As Integer
    Public Struktura As Integer
    Public NB As String
    Public DokumentObcy As String
    Public Forma As Integer
    Public Opis As String
    Public GIDNumer As Integer
End Class

Public Class XLDokumentElemInfo_20202
    Public Wersja As Integer
    Public TowarNazwa As String
    Public TypKorekty As Integer
    Public IloscPrzed As Double
    Public CenaPrzed As Double
    Public Ilosc As Double
    Public Cena As Double
    Public StawkaPod As Integer
    Public FlagaVAT As Integer
    Public JmZ As String
    Public TypJm As Integer
    Public PrzeliczL As Integer
    Public PrzeliczM As Integer
End Class

Public Class XLVatInfo_20202
    Public Wersja As Integer
    Public StawkaPod As Integer
    Public FlagaVat As Integer
    Public Rozliczac As Integer
    Public DeklMiesiac As Integer
    Public DeklRok As Integer
    Public FlagaNB As String
    Public Wartosc As Double
    Public WartoscVat As Double
End Class

Public Class XLZamkniecieDokumentuInfo_20202
    Public Wersja As Integer
    Public Tryb As Integer
    Public GidFirma As Integer
    Public GidNumer As Integer
End Class
