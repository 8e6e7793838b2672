' Makes sure a fixed tree of working folders exists on drive C, creating any that are missing. One
' method walks a hard-coded list of paths and reuses the fields strDestino and ExisteCarpeta for
' each one, so after it returns they hold the last path checked and its result. Each parent path
' comes before its children in the list. The Cfd and Pdf folders each get one subfolder named by
' modVars.modAno. A creation error is dropped and the walk moves on to the next path.
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports System.Drawing.Printing
Imports System.IO
Imports System.Data.OleDb


Partial Public Class Facturacion

#Region "Verifica Carpetas"
    ''' <summary>
    ''' Can be called repeatedly, because a folder that already exists is skipped by the
    ''' Directory.Exists check, so a second run creates nothing.
    ''' </summary>
    Private Sub Verificar_carpeta()

        strDestino = "C:\BDrive"
        ' ExisteCarpeta is checked on disk again for each path rather than carried over, so one
        ' missing folder does not change the test for the next.
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            ' An exception from MkDir, such as denied access, is caught and ignored. The folder
            ' stays absent with no message, and the remaining paths are still tried.
            Try
                MkDir(strDestino)
            Catch ex As Exception
            End Try
        End If

        strDestino = "C:\BDrive\Zback"
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception
            End Try
        End If

        strDestino = "C:\TrfRfc"
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception
            End Try
        End If

        strDestino = "C:\SierraDocs"
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        strDestino = "C:\SierraDocs\FE"
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        strDestino = "C:\SierraDocs\FE\Ventas"
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        strDestino = "C:\SierraDocs\FE\Ventas\Cer"
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        strDestino = "C:\SierraDocs\FE\Ventas\Cfd"
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        strDestino = "C:\SierraDocs\FE\Ventas\Pdf"
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        ' The subfolder name is read from modVars.modAno at call time; if it holds A, the path
        ' becomes C:\SierraDocs\FE\Ventas\Cfd\A, and a different value on a later run adds a
        ' sibling folder.
        strDestino = "C:\SierraDocs\FE\Ventas\Cfd\" + modVars.modAno
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception
            End Try
        End If

        ' Uses the same value as the Cfd branch, so the Cfd and Pdf trees get matching subfolder
        ' names.
        strDestino = "C:\SierraDocs\FE\Ventas\Pdf\" + modVars.modAno
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception
            End Try
        End If

        strDestino = "C:\SierraDocs\WSDL"
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        strDestino = "C:\SierraDocs\WSDL\TEMP"
        ExisteCarpeta = Directory.Exists(strDestino)

        If ExisteCarpeta = False Then
            Try
                MkDir(strDestino)
            Catch ex As Exception

            End Try
        End If

        strDestino = "C:\SierraDocs\WSDL\LOGS"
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
