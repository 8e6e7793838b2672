' Holds the program's process-wide state as public module fields that any code in the project can
' read or change without qualification. These are string, numeric, date and flag values, default
' folder paths, and reusable ADO.NET objects for SQL Server. Because this is a Module, each field
' exists once per process and keeps its value until reassigned, so values left by one operation
' are still present for the next unless code resets them. Fields without an initializer start at
' their type's default: Nothing for String and objects, 0 for numbers and False for Boolean.
Imports System.Data.SqlClient

Module modVars

    Public mstrCnnBDRFC As String
    Public mCveRfc, mFolX, mFecX, mBk, mDigX, mCveX, strCardex As String
    Private darCdx As SqlClient.SqlDataReader
    Private strCdx As String
    Public strFactura As String

    Public mExisteRfc As Boolean
    Public mbolErrCop As Boolean
    Public mPathSvrVta, mPathSvrFac As String
    Public mVersionFactura As String
    Public mFeSer As String
    Public mFeRutSel As String
    Public mFeSelPsw As String
    Public mFeRutCer As String
    Public mFeNumCer As String
    Public mfecadCer As String
    Public mFeNumApr As String
    Public mFeAnoApr As String
    ''' <summary>
    ''' In a VB.NET declaration list, the trailing As String applies to every name, so all of these
    ''' are String. They start as Nothing, not as empty strings like the mDll fields further down.
    ''' </summary>
    Public modDom, modCol, modCiu, modRfc, mLugExp, modNum, modCodPos, modMun, modInteres, modMensaje, mDomExe, mNumExe, mColExe, mExpEn, mCpExe, mMunExe As String
    Public mSvrSmtp, mCveSmtp, mSegSmtp, mPtoSmtp As String
    Public mDeEmi, mPswEmi As String
    Public mAsuEmi, mMsgEmi, mCopia As String
    Public mVecRfc, mUrl As String
    Public modPathUrl As String
    Public mSvrRed As String
    ''' <summary>
    ''' Decimal fields start at 0 and hold base-10 values exactly, so 0.1 + 0.2 equals 0.3 with no
    ''' binary rounding error.
    ''' </summary>
    Public modDecIva, mdecPorDsc As Decimal
    Public mNumPac, mUltCli, mintFolio, mintRef, modReferencia, mTab As Integer
    Public mUsuPac, mPswPac As String
    Public mRegFis, mForPag, mMetPag, mMetPagDes, modIvaIncluido, mNomSuc, mCar, mMetPagWeb As String
    Public mUsoCfdi, mRegFis2, mForPag2, mMetPag2, mUsoCfdi2 As String
    Public mFeCadOri, mFeSelDig, mUuid, mQrcode As String
    Public mCadOriCerSat As String
    Public mSelloSat As String
    Public mCertSat As String
    Public mFecCert As String
    Public mFeFecDoc, modNombreEmpresa, modEdo, modPai, mPaiExe, mEdoExe As String
    Public mSisAut, mSisDem As String
    Public mCliRfc, mCliNom, mCliDom, mCliCol, mCliNum, mCliCp, mCliCiu, mCliEdo, mCliPai, mCliMun, mCliEma, mCliEmaG As String
    Public mFeFol As Integer
    Public modintDigFac As Integer
    Public mFolNot As Integer
    Public mdecSubTotal, mdecIva, mdecTotal, modTca As Decimal
    Public modDecPorIva As Decimal
    Public mdecPro, mdecDsc, mdecSub2, mdecDsc2 As Decimal
    Public modStaRei As String
    Public modImpTxt As String
    Public mNomPac, mMail As String
    Public mCliFol, mCliCve, mCtaPag, mCliCurp As String
    Public mCiuExe As String
    Public modAno, mPathBase, mPathPdf, mPathCfd, mFac, mFacAnt, mFec, mCli As String
    Public mcertificadoSello, mclaveCertSello As String
    Public mDoc, mQrCodeImg As String
    Public modClaveFacManual, mSuc As String
    Public modClaveLicencia As String
    Public mstrSvrSql, mstrPswSql, mArch, mArchTemp As String
    Public mLicAutPc, modLicPc, mLicSie As String
    Public mBolErr As Boolean
    ''' <summary>
    ''' An unset Date field holds Date.MinValue, not Nothing, so code can only detect a missing date
    ''' by comparing it with that value.
    ''' </summary>
    Public mdatFecOpe As Date
    Public mintSuc As Integer
    Public mintDias As Integer
    Public strDesXC, strUniXC, mCveSat, mUniSat, mCtaPred, mLugExp2 As String
    Public decUniXC, decExtXC, decCanXC As Decimal
    Public mMoneda, mTipCam As String
    Public modEdoEmp As String
    Public mCveSatDes, mUniSatDes As String
    Public mTipoDeComprobante As String
    Public mRfcPac As String
    Public mTipRel As String
    Public mUuidRel As String
    Public mMsgErr As String
    Public mLoc As String
    Public mVersionBD As String
    Public mdatFecTkt As Date
    Public mdecSubtotalx As Decimal
    Public txtNom, txtDom, txtCol, txtCp, txtEma, txtNum, txtMun, txtCiu, txtEdo, txtPai, txtrfc, mIp As String

    ''' <summary>
    ''' These objects are created once, when the module is first used, and every caller shares them.
    ''' Fill adds rows to dasCardex until the rows are cleared, and cmdCardex keeps its CommandText,
    ''' Connection and Parameters from its previous use.
    ''' </summary>
    Public dapCardex As New SqlClient.SqlDataAdapter
    Public dasCardex As New DataSet
    Public cmdCardex As New SqlClient.SqlCommand
    Public davCardex As New DataView
    Public datCardex As New DataTable

    Private dapCdx As New SqlClient.SqlDataAdapter
    Private dasCdx As New DataSet
    Private cmdCdx As New SqlClient.SqlCommand
    Private davCdx As New DataView
    Private datCdx As New DataTable

    ''' <summary>
    ''' Shared in the same way as the Cardex objects. They are separate instances, so changing their
    ''' settings leaves dapCardex and cmdCardex untouched.
    ''' </summary>
    Public dapFactura As New SqlClient.SqlDataAdapter
    Public davFactura As New DataView
    Public dasFactura As New DataSet
    Public cmdFactura As New SqlClient.SqlCommand

    ''' <summary>
    ''' These default locations apply until other code assigns new values. mStaFac holds the text
    ''' "1", so comparisons must be made against a string, not against the number 1.
    ''' </summary>
    Public mstrPathRfc As String = "C:\TrfRfc"
    Public mPathVenta As String = "C:\BDrive\ZBack"
    Public mStaFac As String = "1"

    'Tickets
    Public modDataView As New DataView
    ''' <summary>
    ''' modPathBmp ends with a separator, so plain concatenation works: modPathBmp &amp;
    ''' modQrCodeBmp gives C:\SierraDocs\BitMaps\QRCode.bmp. mPathDocs has no trailing separator, so
    ''' one must be added, or Path.Combine used, before appending a file name.
    ''' </summary>
    Public modPathBmp As String = "C:\SierraDocs\BitMaps\"
    Public modQrCodeTxt As String = "QRCode.txt"
    Public modQrCodeBmp As String = "QRCode.bmp"
    Public mPathDocs As String = "C:\SierraDocs"
    Public mBolProcessError As Boolean = False
    ''' <summary>
    ''' These fields start as empty strings rather than Nothing, so Length and string methods can
    ''' be called on them before any assignment.
    ''' </summary>
    Public mDllTicket As String = ""
    Public mDllRFC As String = ""
    Public mDllNombre As String = ""
    Public mDllCorreo As String = ""
    Public mDllProd As String = ""
    Public mDllFolio As String = ""
    Public mDllStatus As String = ""
    Public mDllUUID As String = ""
    Public mDllMsg As String = ""
    Public mDllSerie As String = ""
End Module
