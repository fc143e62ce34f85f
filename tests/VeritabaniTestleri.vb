' The database functions of mdlGenel against the SQL Server stand-in in stubs/SqlSunucu, started here on a free port.
Public Class VeritabaniTestleri
    Private Shared ReadOnly Sunucu As New SqlSunucu.SqlSunucu(0, Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName)

    Public Sub New()
        ' xUnit builds a new instance per test, so the settings are reset before each one;
        ' "host,port" is the SQL Server address form.
        mdlGenel.ErpAyar = New BaglantiAyar With {.Sunucu = "127.0.0.1," & Sunucu.Port, .Veritabani = "ERP", .Kullanici = "sa", .Parola = "sifre"}
    End Sub

    ''' <summary>
    ''' Failed database calls leave their message in the default FormTray's status label.
    ''' </summary>
    Private Shared Function Durum() As String
        Return garriTec.My.MyProject.Forms.FormTray.lblDurum.Text
    End Function

    <Fact>
    Sub Conn_ErpVeMasterAyriVeritabanlari()
        Assert.Equal("ERP", mdlGenel.conn(False).Database)
        Assert.Equal("master", mdlGenel.conn(True).Database)
        mdlGenel.Sorgu_Ozel("create table Kasa (Kod text)", mdlGenel.conn(False))
        Assert.Equal("1", mdlGenel.GDCell("select count(*) from sqlite_master where name = 'Kasa'", mdlGenel.conn(False)))
        Assert.Equal("0", mdlGenel.GDCell("select count(*) from sqlite_master where name = 'Kasa'", mdlGenel.conn(True)))
    End Sub

    <Fact>
    Sub Sorgu_EtkilenenSatirlarVeHata()
        ' Database files outlive each test, so every test creates a table with a name no other
        ' test uses.
        mdlGenel.Sorgu("create table Fis (No integer, Tarih text)", mdlGenel.conn(False))
        Assert.Equal(2, mdlGenel.Sorgu("insert into Fis values (1, '31.12.2026'), (2, '01.01.2027')", mdlGenel.conn(False)))
        ' Sorgu returns -1 instead of throwing; the label reads "Sunucu Bağlantı Hatası! (", the
        ' server's message, ") " and the SQL.
        Assert.Equal(-1, mdlGenel.Sorgu("insert into Yok values (1)", mdlGenel.conn(False)))
        Assert.StartsWith("Sunucu Bağlantı Hatası! (", Durum())
        Assert.Contains("no such table: Yok", Durum())
        Assert.EndsWith(") insert into Yok values (1)", Durum())
    End Sub

    <Fact>
    Sub SorguOzel_EtkilenenSatirlar()
        mdlGenel.Sorgu_Ozel("create table Stok (Kod text, Miktar real); insert into Stok values ('A', 1), ('B', 2)", mdlGenel.conn(False))
        Assert.Equal(1, mdlGenel.Sorgu_Ozel("update Stok set Miktar = 5 where Kod = 'A'", mdlGenel.conn(False)))
        Assert.Equal(2, mdlGenel.Sorgu_Ozel("delete from Stok", mdlGenel.conn(False)))
        Assert.Equal(-1, mdlGenel.Sorgu_Ozel("delete from Yok", mdlGenel.conn(False)))
    End Sub

    <Fact>
    Sub GDDataset_HerSonucIcinTablo()
        ' Two selects give two result sets and so two tables; 1 comes back as an 8-byte integer
        ' (1L), 2.5 as a Double, and the all-null column as DBNull.
        Dim ds = mdlGenel.GDDataset("select 1 as a, 'x' as b; select 2.5 as c, null as d", mdlGenel.conn(False))
        Assert.Equal(2, ds.Tables.Count)
        Assert.Equal(1L, ds.Tables(0).Rows(0)("a"))
        Assert.Equal("x", ds.Tables(0).Rows(0)("b"))
        Assert.Equal(2.5, ds.Tables(1).Rows(0)("c"))
        Assert.Equal(DBNull.Value, ds.Tables(1).Rows(0)("d"))
    End Sub

    <Fact>
    Sub GDTable_SatirlarVeHata()
        mdlGenel.Sorgu_Ozel("create table Cari (Kod text, Bakiye real); insert into Cari values ('C1', 10.5), ('C2', null)", mdlGenel.conn(False))
        Dim dt = mdlGenel.GDTable("select * from Cari order by Kod", mdlGenel.conn(False))
        Assert.Equal({"Kod", "Bakiye"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal(10.5, dt.Rows(0)("Bakiye"))
        ' Unlike Sorgu, GDTable lets the SqlException through but still writes the status label
        ' first.
        Assert.Throws(Of SqlClient.SqlException)(Function() mdlGenel.GDTable("select * from Yok", mdlGenel.conn(False)))
        Assert.StartsWith("Sunucu Bağlantı Hatası! (", Durum())
        Assert.EndsWith(") select * from Yok", Durum())
    End Sub

    <Fact>
    Sub GDRow_IlkSatirYaDaNothing()
        Assert.Equal(1L, mdlGenel.GDRow("select 1 as a union all select 2", mdlGenel.conn(False))("a"))
        ' "where 0" yields no rows, so GDRow gives Nothing.
        Assert.Null(mdlGenel.GDRow("select 1 where 0", mdlGenel.conn(False)))
    End Sub

    <Fact>
    Sub GDCell_IlkHucreMetinOlarak()
        Assert.Equal("7", mdlGenel.GDCell("select 7, 8", mdlGenel.conn(False)))
        ' A NULL cell comes back as an empty string, while no row at all gives Nothing.
        Assert.Equal("", mdlGenel.GDCell("select null", mdlGenel.conn(False)))
        Assert.Null(mdlGenel.GDCell("select 1 where 0", mdlGenel.conn(False)))
    End Sub
End Class
