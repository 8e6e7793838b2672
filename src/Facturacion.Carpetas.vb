Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports System.Drawing.Printing
Imports System.IO
Imports System.Data.OleDb


Partial Public Class Facturacion

#Region "Propiedades"

#End Region

#Region "Verifica Carpetas"
    ''' <summary>
    ''' Makes sure every local folder the invoicing uses exists, creating the missing ones. Each
    ''' failure is swallowed and nothing is reported, so returning from this sub does not mean every
    ''' folder now exists.
    ''' </summary>
    Private Sub Verificar_carpeta()

        Dim RutaCEnv = "C:\BDrive"
        strDestino = RutaCEnv
        ' Directory.Exists also returns False when the path cannot be accessed. MkDir is then
        ' tried and its error is dropped.
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            ' An empty Catch keeps one failure from stopping the later folders from being tried.
            Try
                MkDir(strDestino)
            Catch ex As Exception
            End Try
        End If

        Dim RutaCBje = "C:\BDrive\Zback"
        strDestino = RutaCBje
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception
            End Try
        End If

        Dim RutaCErr = "C:\TrfRfc"
        strDestino = RutaCErr
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception
            End Try
        End If

        Dim Sierra_Docs = "C:\SierraDocs"
        strDestino = Sierra_Docs
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        Dim SD_FE = "C:\SierraDocs\FE"
        strDestino = SD_FE
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        Dim FEVent = "C:\SierraDocs\FE\Ventas"
        strDestino = FEVent
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        Dim FECert = "C:\SierraDocs\FE\Ventas\Cer"
        strDestino = FECert
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        Dim FECFD = "C:\SierraDocs\FE\Ventas\Cfd"
        strDestino = FECFD
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        Dim FEPDF = "C:\SierraDocs\FE\Ventas\Pdf"
        strDestino = FEPDF
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        ' Yearly subfolder named from modVars.modAno. A new year's folder appears only when this
        ' runs with that year's value set.
        Dim RutaCFDA = "C:\SierraDocs\FE\Ventas\Cfd\" + modVars.modAno
        strDestino = RutaCFDA
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception
            End Try
        End If

        ' The PDF tree is split by the same year as the Cfd tree.
        Dim RutaPDFA = "C:\SierraDocs\FE\Ventas\Pdf\" + modVars.modAno
        strDestino = RutaPDFA
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception
            End Try
        End If

        Dim WSDL = "C:\SierraDocs\WSDL"
        strDestino = WSDL
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        Dim WSDLTEMP = "C:\SierraDocs\WSDL\TEMP"
        strDestino = WSDLTEMP
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        Dim WSDLLOGS = "C:\SierraDocs\WSDL\LOGS"
        strDestino = WSDLLOGS
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

    End Sub
#End Region

End Class
