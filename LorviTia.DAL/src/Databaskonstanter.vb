''' <summary>
''' Holds SQL text for reading invoice history and master data, with a SQL Server form and a Jet
''' form of each sales query. Jet uses IIF(ISNULL(x), ...), True and a parenthesis around each
''' nested join, while the SQL Server form uses two-argument ISNULL, TOP and 1. Every query uses
''' positional ? markers, so the caller must add parameters in the order the markers appear. The
''' four sales queries return the same columns in the same order, apart from letter case, so one row
''' mapping can read any of them. They fetch new rows either by excluding a block of invoice numbers
''' or by taking Ids above a given value, and always from a start date.
''' </summary>
Public Class Databaskonstanter

    ''' <summary>
    ''' Number-series fetch for SQL Server, one row per invoice line joined to its head. Bind the
    ''' lower bound, then the upper bound, then the start date. With 1000 and 2000, invoices 999 and
    ''' 2001 are returned, and 1000 through 2000 are skipped. Id is the constant 0 because this mode
    ''' does not track heads by Id. LevNr is null for an item with no primary supplier, and
    ''' KampanjNamn falls back to the line's own name when no Kampanj row matches.
    ''' </summary>
    Public Const SQL_HÄMTA_FÖRSÄLJNINGSDATA_FDTDATALAGER_NUMMERSERIE = _
        "SELECT " & _
        "0 AS Id, " & _
        "FaktHstH.FakturaNr, " & _
        "FaktHstH.KontantNr, " & _
        "FaktHstH.Ordernr, " & _
        "FaktHstH.KundNr, " & _
        "FaktHstH.MomsSättning, " & _
        "FaktHstK.Typ, " & _
        "FaktHstK.Rad, " & _
        "FaktHstK.ArtikelNr, " & _
        "FaktHstH.OffertDatum, " & _
        "FaktHstH.OrderDatum, " & _
        "FaktHstH.OffertGiltigDatum, " & _
        "FaktHstH.Levdatum, " & _
        "FaktHstH.Datum, " & _
        "FaktHstH.Vår_referens, " & _
        "FaktHstK.Levererat, " & _
        "FaktHstK.aPris, " & _
        "FaktHstK.RekPris, " & _
        "FaktHstH.LagerStälleID, " & _
        "FaktHstK.Rabatt, " & _
        "FaktHstK.RabattBelopp, " & _
        "FaktHstK.Anskaffning, " & _
        "FaktHstK.Belopp, " & _
        "FaktHstK.MomsBelopp, " & _
        "FaktHstK.Moms, " & _
        "ISNULL(Kampanj.KampanjNamn, FaktHstK.KampanjNamn) AS KampanjNamn, " & _
        "FaktHstK.Konto, " & _
        "FaktHstK.Kställe, " & _
        "FaktHstK.Kbärare, " & _
        "FaktHstH.Valuta, " & _
        "FaktHstH.Kurs, " & _
        "FaktHstK.Benämning, " & _
        "FaktHstK.InnehållsTyp, " & _
        "FaktHstK.KampanjNr, " & _
        "Art.Artikelgrupp, " & _
        "Art.Varugrupp, " & _
        "Art.Medelpris, " & _
        "Lagerställe.ExportidSuffix, " & _
        "Grupp.Namn, " & _
        "ArtLev.LevNr, " & _
        "Kampanj.PortalNr " & _
    "FROM " & _
        "((((FaktHstH INNER JOIN FaktHstK " & _
        "ON FaktHstH.FakturaNr = FaktHstK.FakturaNr " & _
        "AND FaktHstH.OrderNr = FaktHstK.OrderNr) " & _
        "LEFT JOIN Art ON FaktHstK.ArtikelNr = Art.ArtikelNr) " & _
        "LEFT JOIN Lagerställe ON Lagerställe.LagerStälleID = FaktHstH.LagerStälleID) " & _
        "LEFT JOIN Grupp ON Art.Artikelgrupp = Grupp.ArtikelGrupp) " & _
        "LEFT JOIN ARTLEV ON Art.Artikelnr = ArtLev.ArtikelNr AND ArtLev.Primär = 1 " & _
        "LEFT JOIN Kampanj ON FaktHstK.KampanjNr = Kampanj.KampanjNr " & _
    "WHERE (FaktHstH.Fakturanr < ? OR FaktHstH.FAKTURANR > ?) " & _
    "AND FaktHstH.Datum >= ? " & _
    "ORDER BY FaktHstH.Fakturanr, Rad"

    ''' <summary>
    ''' Jet needs a parenthesis around each nested join. Filtering ArtLev in the derived table
    ''' first keeps lines whose item has no primary supplier, with a null LevNr, as the SQL
    ''' Server form does.
    ''' </summary>
    Public Const SQL_JET_HÄMTA_FÖRSÄLJNINGSDATA_FDTDATALAGER_NUMMERSERIE = _
    "SELECT " & _
        "0 AS Id, " & _
        "FaktHstH.FakturaNr, " & _
        "FaktHstH.KontantNr, " & _
        "FaktHstH.Ordernr, " & _
        "FaktHstH.KundNr, " & _
        "FaktHstH.MomsSättning, " & _
        "FaktHstK.Typ, " & _
        "FaktHstK.Rad, " & _
        "FaktHstK.ArtikelNr, " & _
        "FaktHstH.OffertDatum, " & _
        "FaktHstH.OrderDatum, " & _
        "FaktHstH.OffertGiltigDatum, " & _
        "FaktHstH.Levdatum, " & _
        "FaktHstH.Datum, " & _
        "FaktHstH.Vår_referens, " & _
        "FaktHstK.Levererat, " & _
        "FaktHstK.aPris, " & _
        "FaktHstK.RekPris, " & _
        "FaktHstH.LagerStälleID, " & _
        "FaktHstK.Rabatt, " & _
        "FaktHstK.RabattBelopp, " & _
        "FaktHstK.Anskaffning, " & _
        "FaktHstK.Belopp, " & _
        "FaktHstK.MomsBelopp, " & _
        "FaktHstK.Moms, " & _
        "IIF(ISNULL(Kampanj.KampanjNamn), FaktHstK.KampanjNamn, Kampanj.KampanjNamn) AS KampanjNamn, " & _
        "FaktHstK.Konto, " & _
        "FaktHstK.Kställe, " & _
        "FaktHstK.Kbärare, " & _
        "FaktHstH.Valuta, " & _
        "FaktHstH.Kurs, " & _
        "FaktHstK.Benämning, " & _
        "FaktHstK.InnehållsTyp, " & _
        "FaktHstK.KampanjNr, " & _
        "Art.Artikelgrupp, " & _
        "Art.Varugrupp, " & _
        "Art.Medelpris, " & _
        "Lagerställe.ExportidSuffix, " & _
        "Grupp.Namn, " & _
        "AL.LevNr, " & _
        "Kampanj.PortalNr " & _
    "FROM " & _
        "(((((FaktHstH INNER JOIN FaktHstK " & _
        "ON FaktHstH.FakturaNr = FaktHstK.FakturaNr " & _
        "AND FaktHstH.OrderNr = FaktHstK.OrderNr) " & _
        "LEFT JOIN Art ON FaktHstK.ArtikelNr = Art.ArtikelNr) " & _
        "LEFT JOIN Lagerställe ON Lagerställe.LagerStälleID = FaktHstH.LagerStälleID) " & _
        "LEFT JOIN Grupp ON Art.Artikelgrupp = Grupp.ArtikelGrupp) " & _
        "LEFT JOIN (SELECT Artikelnr, Levnr FROM ArtLev WHERE Primär = True) AS AL ON Art.ArtikelNr = AL.ArtikelNr) " & _
        "LEFT JOIN Kampanj ON FaktHstK.KampanjNr = Kampanj.KampanjNr " & _
    "WHERE (FaktHstH.Fakturanr < ? OR FaktHstH.FAKTURANR > ?) " & _
    "AND FaktHstH.Datum >= ? " & _
    "ORDER BY FaktHstH.Fakturanr, Rad"

    ''' <summary>
    ''' Id-based fetch for SQL Server. Bind the last Id already read, then the start date. A null
    ''' KontantNr becomes 0. RabattBelopp adds the distributed discount with null taken as 0, so 50
    ''' plus null gives 50. LevNr comes from a correlated TOP 1 subquery, so each invoice line gives
    ''' at most one row whatever the number of primary suppliers.
    ''' </summary>
    Public Const SQL_HÄMTA_FÖRSÄLJNINGSDATA_FDTDATALAGER_86_IDNUMMER = _
        "SELECT " & _
        "FaktHstH.Id, " & _
        "FaktHstH.FakturaNr, " & _
        "isnull(FaktHstH.KontantNr, 0) as KontantNr, " & _
        "FaktHstH.Ordernr, " & _
        "FaktHstH.KundNr, " & _
        "FaktHstH.MomsSättning, " & _
        "FaktHstK.Typ, " & _
        "FaktHstK.Rad, " & _
        "FaktHstK.ArtikelNr, " & _
        "FaktHstH.OffertDatum, " & _
        "FaktHstH.OrderDatum, " & _
        "FaktHstH.OffertGiltigDatum, " & _
        "FaktHstH.Levdatum, " & _
        "FaktHstH.Datum, " & _
        "FaktHstH.Vår_referens, " & _
        "FaktHstK.Levererat, " & _
        "FaktHstK.aPris, " & _
        "FaktHstK.RekPris, " & _
        "FaktHstH.LagerStälleID, " & _
        "FaktHstK.Rabatt, " & _
        "FaktHstK.RabattBelopp + ISNULL(FaktHstK.RabattFördelad, 0) AS RabattBelopp, " & _
        "FaktHstK.Anskaffning, " & _
        "FaktHstK.Belopp, " & _
        "FaktHstK.MomsBelopp, " & _
        "FaktHstK.Moms, " & _
        "ISNULL(Kampanj.KampanjNamn, FaktHstK.KampanjNamn) AS KampanjNamn, " & _
        "FaktHstK.Konto, " & _
        "FaktHstK.Kställe, " & _
        "FaktHstK.Kbärare, " & _
        "FaktHstH.Valuta, " & _
        "FaktHstH.Kurs, " & _
        "FaktHstK.Benämning, " & _
        "FaktHstK.InnehållsTyp, " & _
        "FaktHstK.KampanjNr, " & _
        "Art.Artikelgrupp, " & _
        "Art.Varugrupp, " & _
        "Art.Medelpris, " & _
        "Lagerställe.ExportidSuffix, " & _
        "Grupp.Namn, " & _
        "(SELECT TOP 1 LevNr FROM ARTLEV WHERE ArtLev.ArtikelNr = Art.ArtikelNr AND ArtLev.Primär = 1) LevNr, " & _
        "Kampanj.PortalNr " & _
    "FROM " & _
        "((((FaktHstH INNER JOIN FaktHstK " & _
        "ON FaktHstH.FakturaNr = FaktHstK.FakturaNr " & _
        "AND FaktHstH.OrderNr = FaktHstK.OrderNr) " & _
        "LEFT JOIN Art ON FaktHstK.ArtikelNr = Art.ArtikelNr) " & _
        "LEFT JOIN Lagerställe ON Lagerställe.LagerStälleID = FaktHstH.LagerStälleID) " & _
        "LEFT JOIN Grupp ON Art.Artikelgrupp = Grupp.ArtikelGrupp) " & _
        "LEFT JOIN Kampanj ON FaktHstK.KampanjNr = Kampanj.KampanjNr " & _
    "WHERE FaktHstH.Id > ? " & _
    "AND FaktHstH.Datum >= ? " & _
    "ORDER BY FaktHstH.Fakturanr, Rad"

    ''' <summary>
    ''' Jet form of the Id-based fetch, with the same parameter order. It starts from FaktHstK and
    ''' left-joins the head on FakturaNr alone. The WHERE on FaktHstH.Id still drops any line
    ''' without a head, because a null Id never passes Id &gt; ?. KampanjNamn is read straight from
    ''' the line, and the Kampanj join only supplies PortalNr. With no ORDER BY, rows arrive in the
    ''' order Jet returns them.
    ''' </summary>
    Public Const SQL_JET_HÄMTA_FÖRSÄLJNINGSDATA_FDTDATALAGER_86_IDNUMMER = _
        "SELECT " & _
        "FaktHstH.Id, " & _
        "FaktHstH.FakturaNr, " & _
        "FaktHstH.KontantNr, " & _
        "FaktHstH.Ordernr, " & _
        "FaktHstH.Kundnr, " & _
        "FaktHstH.MomsSättning, " & _
        "FaktHstK.Typ, " & _
        "FaktHstK.Rad, " & _
        "FaktHstK.ArtikelNr, " & _
        "FaktHstH.OffertDatum, " & _
        "FaktHstH.Orderdatum, " & _
        "FaktHstH.OffertGiltigDatum, " & _
        "FaktHstH.Levdatum, " & _
        "FaktHstH.Datum, " & _
        "FaktHstH.Vår_referens, " & _
        "FaktHstK.Levererat, " & _
        "FaktHstK.aPris, " & _
        "FaktHstK.RekPris, " & _
        "FaktHstH.LagerStälleID, " & _
        "FaktHstK.Rabatt, " & _
        "FaktHstK.RabattBelopp + IIF(ISNULL(FaktHstK.RabattFördelad), 0, FaktHstK.RabattFördelad) AS RabattBelopp, " & _
        "FaktHstK.Anskaffning, " & _
        "FaktHstK.Belopp, " & _
        "FaktHstK.MomsBelopp, " & _
        "FaktHstK.Moms, " & _
        "FaktHstK.KampanjNamn, " & _
        "FaktHstK.Konto, " & _
        "FaktHstK.Kställe, " & _
        "FaktHstK.Kbärare, " & _
        "FaktHstH.Valuta, " & _
        "FaktHstH.Kurs, " & _
        "FaktHstK.Benämning, " & _
        "FaktHstK.Innehållstyp, " & _
        "FaktHstK.KampanjNr, " & _
        "Art.Artikelgrupp, " & _
        "Art.Varugrupp, " & _
        "Art.Medelpris, " & _
        "LagerStälle.ExportIdSuffix, " & _
        "Grupp.Namn, " & _
        "AL.Levnr, " & _
        "Kampanj.PortalNr " & _
    "FROM " & _
        "(((((FaktHstK LEFT JOIN Art ON FaktHstK.ArtikelNr = Art.ArtikelNr) " & _
        "LEFT JOIN (SELECT Artikelnr, Levnr FROM ArtLev WHERE Primär = True) AS AL ON Art.ArtikelNr = AL.ArtikelNr) " & _
        "LEFT JOIN (FaktHstH LEFT JOIN LagerStälle ON FaktHstH.LagerStälleID = LagerStälle.LagerStälleID) " & _
        "ON FaktHstK.FakturaNr = FaktHstH.FakturaNr) " & _
        "LEFT JOIN Grupp ON Art.Artikelgrupp = Grupp.ArtikelGrupp) " & _
        "LEFT JOIN Kampanj ON FaktHstK.KampanjNr = Kampanj.KampanjNr) " & _
    "WHERE FaktHstH.Id > ? " & _
    "AND FaktHstH.Datum >= ?;"

    ''' <summary>
    ''' Reads the five VAT percentage columns from BasFakt1, returning every row the table holds.
    ''' </summary>
    Public Const SQL_HÄMTA_MOMSPROCENT_AVANCE = _
        "SELECT MomsProcent_1, MomsProcent_2, MomsProcent_3, MomsProcent_4, MomsProcent_5 FROM BasFakt1"

    ''' <summary>
    ''' Articles whose RevideradDag falls on or after the single date parameter. SELECT * makes the
    ''' column set follow the ART table as it stands.
    ''' </summary>
    Public Const SQL_HÄMTA_ARTIKLAR_AVANCE = _
        "SELECT * FROM ART WHERE RevideradDag >= ?"

    ''' <summary>
    ''' Grupp holds both article and customer groups, told apart by which column is non-null. A row
    ''' with both set is returned here and by the customer group query.
    ''' </summary>
    Public Const SQL_HÄMTA_ARTIKELGRUPPER_AVANCE = _
        "SELECT * FROM Grupp WHERE NOT Artikelgrupp IS NULL"

    ''' <summary>
    ''' The whole Varugrupp table, unfiltered.
    ''' </summary>
    Public Const SQL_HÄMTA_VARUGRUPPER_AVANCE = _
        "SELECT * FROM Varugrupp"

    ''' <summary>
    ''' Customer groups from the shared Grupp table, picked out by a non-null Kundgrupp.
    ''' </summary>
    Public Const SQL_HÄMTA_KUNDGRUPPER_AVANCE = _
        "SELECT * FROM Grupp WHERE NOT Kundgrupp IS NULL"

    ''' <summary>
    ''' Customers revised on or after the date parameter, leaving out the row whose KundNr is the
    ''' literal '$MALL$'.
    ''' </summary>
    Public Const SQL_HÄMTA_KUNDER_AVANCE_DATUM = _
        "SELECT * FROM Kund WHERE RevideradDag >= ? AND KundNr <> '$MALL$'"

    ''' <summary>
    ''' Reads Kundnr from every row of Licens, and the caller decides which row to use.
    ''' </summary>
    Public Const SQL_HÄMTA_FDTKUNDNR_AVANCELIC = _
        "SELECT Kundnr from Licens"

End Class
