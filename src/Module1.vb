' Holds the program's shared settings objects and the helpers that run SQL Server queries with
' them. conn builds a connection string from the shared ErpAyar settings, so ErpAyar must be
' filled in before any query runs. The returned connection is passed to Sorgu, Sorgu_Ozel,
' GDDataset or GDTable, and each of these opens and closes it itself. GDRow and GDCell are built
' on GDTable. The Hata functions turn exception objects into Turkish user messages, and the small
' classes below are property holders for connection, general, receipt and card-payment settings.
Imports System.Data
Imports System.Data.SqlClient
Public Class mdlGenel
    Public Shared KayitAdresi As String
    Public Shared SecilenSatir As DataGridViewRow
    ''' <summary>
    ''' Only ErpAyar feeds conn; KontAyar has the same four connection fields but is not read by any
    ''' code here.
    ''' </summary>
    Public Shared ErpAyar As New BaglantiAyar
    Public Shared GenAyar As New GenelAyar
    Public Shared KontAyar As New Kontrol
    Public Shared CihazSeriNo As String
    Public Shared Yazici As String
    Public Shared FisUrunBilg As New FisUrunBilgileri


    ''' <summary>
    ''' Returns a new, unopened connection on every call. Passing True targets the master database
    ''' instead of ErpAyar.Veritabani. A fresh object matters because Sorgu, Sorgu_Ozel and
    ''' GDDataset dispose the connection they are given.
    ''' </summary>
    Public Shared Function conn(ByVal Master As Boolean) As SqlClient.SqlConnection
        Return New SqlClient.SqlConnection("Server=" & ErpAyar.Sunucu & ";Database=" & IIf(Master = False, ErpAyar.Veritabani, "master") & ";User Id=" & ErpAyar.Kullanici & ";Password=" & ErpAyar.Parola & ";Connect Timeout=600;")
    End Function
    Public Shared Function Sorgu(ByVal sqlCumle As String, ByVal connection As SqlClient.SqlConnection) As Integer
        Dim _returnedValue As Integer = -1
        ' Using disposes the caller's connection when the method ends, so it cannot be reused for
        ' a later call; pass a new one such as conn(False).
        Using connection
            Try
                connection.Open()
                ' The "set dateformat dmy" prefix makes SQL Server read date literals in this
                ' batch as day, month, year.
                Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("set dateformat dmy " & sqlCumle, connection)
                cmd.CommandTimeout = 6000
                Try
                    ' ExecuteNonQuery gives the affected row count. If the statement fails, the
                    ' result stays -1 and the error text plus the SQL are only written to
                    ' FormTray's status label, so callers must check the return value.
                    _returnedValue = cmd.ExecuteNonQuery()
                Catch ex As Exception
                    FormTray.lblDurum.Text = "Sunucu Bağlantı Hatası! (" & ex.Message & ") " & sqlCumle
                Finally
                    cmd.Connection.Close()
                    cmd.Dispose()
                    connection.Close()
                End Try
            Catch ex As Exception
                ' Reached when Open fails: the user sees a message box and -1 is returned.
                MsgBox("Sunucuya Ulaşılamıyor...")
            Finally
            End Try
        End Using
        Return _returnedValue
    End Function
    ''' <summary>
    ''' Same flow and return rules as Sorgu, but the SQL text is sent unchanged, without the
    ''' date-format prefix.
    ''' </summary>
    Public Shared Function Sorgu_Ozel(ByVal sqlCumle As String, ByVal connection As SqlClient.SqlConnection) As Integer
        Dim _returnedValue As Integer = -1
        Using connection
            Try
                connection.Open()
                Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlCumle, connection)
                cmd.CommandTimeout = 6000
                Try
                    _returnedValue = cmd.ExecuteNonQuery()
                Catch ex As Exception
                    FormTray.lblDurum.Text = "Sunucu Bağlantı Hatası! (" & ex.Message & ") " & sqlCumle
                Finally
                    cmd.Connection.Close()
                    cmd.Dispose()
                    connection.Close()
                End Try
            Catch ex As Exception
                MsgBox("Sunucuya Ulaşılamıyor...")
            Finally
            End Try
        End Using
        Return _returnedValue
    End Function
    Public Shared Function GDDataset(ByVal sqlCumle As String, ByVal Connection As SqlConnection) As DataSet
        'Sunucudan veri çekmede kullanılan fonksiyon
        Dim _ds As New DataSet
        ' The connection is disposed here too. Errors show a message box and are rethrown, so the
        ' caller still gets the exception.
        Using Connection
            Try
                Connection.Open()
                Dim _da As New SqlDataAdapter("set dateformat dmy " & sqlCumle, Connection)
                ' This timeout is 600 seconds, a tenth of the 6000 used by Sorgu and Sorgu_Ozel.
                _da.SelectCommand.CommandTimeout = 600
                _da.Fill(_ds)
                _da.Dispose()
                Connection.Close()
            Catch ex As Exception
                MsgBox(ex.Message)
                Throw
            End Try
        End Using
        Return _ds
    End Function
    ''' <summary>
    ''' Unlike the helpers above, this one only closes the connection in Finally and does not
    ''' dispose it. Errors go to the status label and are rethrown, so GDRow and GDCell throw as
    ''' well.
    ''' </summary>
    Public Shared Function GDTable(ByVal sqlCumle As String, ByVal connection As SqlClient.SqlConnection) As DataTable
        'Sunucudan veri çekmede kullanılan fonksiyon
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("set dateformat dmy " & sqlCumle, connection)
        Dim dt As DataTable = New DataTable
        Try
            connection.Open()
            da.Fill(dt)
        Catch ex As Exception
            FormTray.lblDurum.Text = "Sunucu Bağlantı Hatası! (" & ex.Message & ") " & sqlCumle
            Throw
        Finally
            da.Dispose()
            connection.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Weights alternate 3,1,3,… starting from the rightmost digit. For "400638133393" the reversed
    ''' digits 3,9,3,3,3,1,8,3,6,0,0,4 give a weighted total of 89; 89 Mod 10 is 9 and 10-9 = 1, so
    ''' the check digit is 1.
    ''' </summary>
    Public Shared Function ChecksumEAN13(ByVal barcode As String) As Integer
        Dim Total, Weight As Integer
        Total = 0
        Weight = 3
        Dim NewBarcode() As Char = barcode.ToCharArray
        Array.Reverse(NewBarcode)
        barcode = New String(NewBarcode)
        For Each Code As Char In barcode
            ' Characters that are not digits are skipped without flipping the weight.
            If Code >= "0" And Code <= "9" Then
                Total = Total + (Val(Code) * Weight)
                If Weight = 3 Then
                    Weight = 1
                Else
                    Weight = 3
                End If
            End If
        Next Code
        ' When the total ends in 0, the expression 10 - 0 would give 10, so 0 is returned instead;
        ' this keeps the result between 0 and 9.
        Return IIf(10 - (Total Mod 10) = 10, 0, 10 - (Total Mod 10))
    End Function
    Public Shared Function GDRow(ByVal sqlCumle As String, ByVal connection As SqlClient.SqlConnection) As DataRow
        Dim dt As DataTable = GDTable(sqlCumle, connection)
        ' An empty result gives Nothing, while a failed query throws from GDTable, so callers can
        ' tell the two cases apart.
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function


    Public Shared Function GDCell(ByVal sqlCumle As String, ByVal connection As SqlClient.SqlConnection) As String
        Dim dt As DataTable = GDTable(sqlCumle, connection)
        If dt.Rows.Count = 0 Then Return Nothing
        ' Only the first column of the first row is read. A DBNull value there comes back as an
        ' empty string, not Nothing.
        Return dt.Rows(0)(0).ToString
    End Function
    ''' <summary>
    ''' ex is late-bound, so any object with Message and HResult works. Only HResult 272 replaces
    ''' the message; Hatafp behaves identically.
    ''' </summary>
    Public Shared Function HataGMP(ByVal ex As Object) As String
        Dim sHata As String = ex.Message
        Select Case ex.HResult
            Case 272
                sHata = "Kağıt bitti veya kapak açık..."
        End Select
        Return sHata
    End Function
    Public Shared Function Hatafp(ByVal ex As Object) As String
        Dim sHata As String = ex.Message
        Select Case ex.HResult
            Case 272
                sHata = "Kağıt bitti veya kapak açık..."
        End Select
        Return sHata
    End Function
    Public Shared Function HataSys(ByVal ex As Object) As String
        Dim sHata = ""
        ' The inner exception's message is used when one exists, otherwise the outer one.
        If IsNothing(ex.InnerException) Then
            sHata = ex.Message
        Else
            sHata = ex.InnerException.Message
        End If
        ' A matching code replaces the message chosen above entirely.
        Select Case ex.HResult
            Case 272
                sHata = "Kağıt bitti veya kapak açık..."
            Case "-2146233088"
                sHata = "GMP3 Hatası! Şifre ekranına kadar çıkıp. Tekrar deneyin..."
            Case "-2146232800"
                sHata = "Kurulan bağlantı ÖKC cihazı tarafından kapatıldı..."

        End Select
        Return sHata
    End Function


End Class
Public Class KrediKartOdemeBilgileri
    Public Property Batch_No As String
    Public Property isReceipt As Boolean
    Public Property Receipt_Data As String
    Public Property Response_Code As String
    Public Property txn_No As String
    Public Property Bank_ID As String
    Public Property BankRef_No As String
    Public Property Pan As String
    Public Property Discount_Applied As Boolean
    Public Property Swipe_Mode As String
    Public Property Sequence_Number As String
    Public Property Instalment As Long
    Public Property isOnline As Boolean
    Public Property Bank_Error As Object
End Class
Public Class FisUrunBilgileri
    Public Property KodVarmi As Boolean
    Public Property AciklamaVarmi As Boolean
    Public Property SinifVarmi As Boolean
    Public Property StokSinifi As String

    Public Sub New()
    End Sub

    Public Sub New(xKodVarmi As Boolean, xAciklamaVarmi As Boolean, xSinifVarmi As Boolean, xStokSinifi As String)
        Me.KodVarmi = xKodVarmi
        Me.AciklamaVarmi = xAciklamaVarmi
        Me.SinifVarmi = xSinifVarmi
        Me.StokSinifi = xStokSinifi
    End Sub
End Class
''' <summary>
''' Same shape as the first four BaglantiAyar properties.
''' </summary>
Public Class Kontrol
    Public Property Sunucu As String
    Public Property Kullanici As String
    Public Property Parola As String
    Public Property Veritabani As String

    Public Sub New()

    End Sub
    Public Sub New(xSunucu As String, xKullanici As String, xParola As String, xVeritabani As String)
        Me.Sunucu = xSunucu
        Me.Kullanici = xKullanici
        Me.Parola = xParola
        Me.Veritabani = xVeritabani
    End Sub
End Class
Public Class GenelAyar
    Public Property VergiNo As String
    Public Property OKCSeriNo As String
    Public Property WindowsBaslangic As Boolean

    Public Sub New()

    End Sub
    Public Sub New(xVergiNo As String, xOKCSeriNo As String, xWindowsBaslangic As Boolean)
        Me.VergiNo = xVergiNo
        Me.OKCSeriNo = xOKCSeriNo
        Me.WindowsBaslangic = xWindowsBaslangic
    End Sub
End Class
Public Class BaglantiAyar
    Public Property Sunucu As String
    Public Property Kullanici As String
    Public Property Parola As String
    Public Property Veritabani As String
    Public Property KasaKodu As String
    Public Property FisTipi As String
    Public Property FaturaTipi As String
    Public Property eFaturaTipi As String
    Public Property FisLimit As String
    Public Property eArsivmi As Boolean
    Public Property IskontoGorunmesin As Boolean


    Public Sub New()

    End Sub
    ''' <summary>
    ''' Parameter order differs from property order: xeArsivmi comes seventh, before xFaturaTipi.
    ''' IskontoGorunmesin is never set here and stays False.
    ''' </summary>
    Public Sub New(xSunucu As String, xKullanici As String, xParola As String, xVeritabani As String, xKasaKodu As String, xFisTipi As String, xeArsivmi As String, xFaturaTipi As String, xeFaturaTipi As String, xFisLimit As String)
        Me.Sunucu = xSunucu
        Me.Kullanici = xKullanici
        Me.Parola = xParola
        Me.Veritabani = xVeritabani
        Me.KasaKodu = xKasaKodu
        Me.FisTipi = xFisTipi
        Me.FaturaTipi = xFaturaTipi
        ' CBool accepts text such as "True", "False" or a number, and throws InvalidCastException
        ' for other text.
        Me.eArsivmi = CBool(xeArsivmi)
        Me.eFaturaTipi = xeFaturaTipi
        Me.FisLimit = xFisLimit
    End Sub

End Class
