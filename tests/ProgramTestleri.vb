<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ProgramTestleri
    <Fact>
    Sub Baslangic_VarsayilanFormTrayAcilir()
        ' The default instance from My.Forms is the same one FormTray.Main passes to
        ' Application.Run, so its state can be read after the loop ends.
        Dim form = garriTec.My.MyProject.Forms.FormTray
        Dim acik = False
        ' Application.Idle first fires once the message loop is running and the form is shown;
        ' reading visibility there, then calling ExitThread, ends Application.Run so Main returns
        ' and the test cannot hang.
        AddHandler Application.Idle, Sub()
                                         acik = form.Visible AndAlso form.lblDurum.Visible
                                         Application.ExitThread()
                                     End Sub
        FormTray.Main()
        Assert.True(acik)
    End Sub

    <Fact>
    Sub ChecksumEAN13_KontrolHanesi()
        ' The expected digits follow the EAN-13 weighting:
        ' 4·1+0·3+0·1+6·3+3·1+8·3+1·1+3·3+3·1+3·3+9·1+3·3 = 89, and 10−9 = 1.
        Assert.Equal(1, mdlGenel.ChecksumEAN13("400638133393"))
        Assert.Equal(0, mdlGenel.ChecksumEAN13("501234567890"))
        ' The same digits with a hyphen and a space must give the same check digit, so separators
        ' are expected to be skipped.
        Assert.Equal(1, mdlGenel.ChecksumEAN13("4006-3813 3393"))
    End Sub

    <Fact>
    Sub HataGMPVeHatafp_KagitBitti()
        ' The second COMException argument is the error code; code 272 must map to the paper
        ' message in both mappers, while other codes pass the exception's own message through.
        Dim kagit As New COMException("x", 272), diger As New COMException("Yazıcı hatası", 5)
        Assert.Equal("Kağıt bitti veya kapak açık...", mdlGenel.HataGMP(kagit))
        Assert.Equal("Kağıt bitti veya kapak açık...", mdlGenel.Hatafp(kagit))
        Assert.Equal("Yazıcı hatası", mdlGenel.HataGMP(diger))
        Assert.Equal("Yazıcı hatası", mdlGenel.Hatafp(diger))
    End Sub

    <Fact>
    Sub HataSys_IcHataVeKodlar()
        ' An inner exception's message wins over the outer one.
        Assert.Equal("iç", mdlGenel.HataSys(New InvalidOperationException("dış", New Exception("iç"))))
        Assert.Equal("dış", mdlGenel.HataSys(New InvalidOperationException("dış")))
        Assert.Equal("Kağıt bitti veya kapak açık...", mdlGenel.HataSys(New COMException("x", 272)))
        ' A plain Exception and an IOException get fixed texts, whatever their own message says.
        Assert.Equal("GMP3 Hatası! Şifre ekranına kadar çıkıp. Tekrar deneyin...", mdlGenel.HataSys(New Exception("x")))
        Assert.Equal("Kurulan bağlantı ÖKC cihazı tarafından kapatıldı...", mdlGenel.HataSys(New IOException("x")))
    End Sub
End Class
