Public Class TestyOkna

    Public Sub New()
        Nowe_Srodowisko()
    End Sub

    <Fact>
    Public Sub Start_pokazuje_wersje_demo_interwal_i_odliczanie()
        Uruchom()
        W_Oknie(Sub()
                    Assert.Equal("Import HA z xml [ver.1.0.0.0]  wersja demo", Okno.Text)
                    Assert.Equal(120D, Okno.NumericUpDown1.Value)
                    Assert.True(Okno.Timer3.Enabled)
                    Assert.Equal(120000, Okno.Timer3.Interval)
                    Assert.Equal("Status  - czuwanie ", Okno.TSL_Status.Text)
                End Sub)
    End Sub
End Class
