-- Invoicing database BDRfc_<key>_<year>. Many reads are SELECT * by ordinal, so the column
-- order of each table and view is part of the contract with the library.

CREATE TABLE RfcParametros (
    RfcParametros_ClaveParametros CHAR(4) NOT NULL PRIMARY KEY,
    RfcParametros_Reservado01 VARCHAR(50),
    RfcParametros_Reservado02 VARCHAR(50),
    RfcParametros_Reservado03 VARCHAR(50),
    RfcParametros_Reservado04 VARCHAR(50),
    RfcParametros_Reservado05 VARCHAR(50),
    RfcParametros_Version VARCHAR(10),
    RfcParametros_Reservado07 VARCHAR(50),
    RfcParametros_Reservado08 VARCHAR(50),
    RfcParametros_ClaveFacManual VARCHAR(10),
    RfcParametros_Reservado10 VARCHAR(50),
    RfcParametros_IvaIncluido CHAR(1),
    RfcParametros_Reservado12 VARCHAR(50),
    RfcParametros_Reservado13 VARCHAR(50),
    RfcParametros_Reservado14 VARCHAR(50),
    RfcParametros_Reservado15 VARCHAR(50),
    RfcParametros_Reservado16 VARCHAR(50),
    RfcParametros_Reservado17 VARCHAR(50),
    RfcParametros_Reservado18 VARCHAR(50),
    RfcParametros_Reservado19 VARCHAR(50),
    RfcParametros_Reservado20 VARCHAR(50),
    RfcParametros_Reservado21 VARCHAR(50),
    RfcParametros_Serie VARCHAR(10),
    RfcParametros_RutaSello VARCHAR(250),
    RfcParametros_PswSello VARCHAR(50),
    RfcParametros_RutaCertificado VARCHAR(250),
    RfcParametros_NumCertificado VARCHAR(20),
    RfcParametros_CadenaCertificado VARCHAR(MAX),
    RfcParametros_NumAprobacion VARCHAR(20),
    RfcParametros_AnoAprobacion VARCHAR(4),
    RfcParametros_Numero VARCHAR(20),
    RfcParametros_CodigoPostal VARCHAR(10),
    RfcParametros_Municipio VARCHAR(60),
    RfcParametros_ClaveCiudad VARCHAR(10),
    RfcParametros_SmtpServidor VARCHAR(100),
    RfcParametros_SmtpClave VARCHAR(50),
    RfcParametros_SmtpSeguridad CHAR(1),
    RfcParametros_SmtpPuerto VARCHAR(6),
    RfcParametros_CorreoEnvio VARCHAR(100),
    RfcParametros_CorreoPsw VARCHAR(50),
    RfcParametros_CorreoAsunto VARCHAR(100),
    RfcParametros_CorreoMensaje VARCHAR(250),
    RfcParametros_CorreoCopia VARCHAR(100),
    RfcParametros_VectorConfiguracion CHAR(100),
    RfcParametros_Calle VARCHAR(100),
    RfcParametros_Colonia VARCHAR(60),
    RfcParametros_Reservado46 VARCHAR(50),
    RfcParametros_Rfc VARCHAR(13),
    RfcParametros_LugarExpedicion VARCHAR(100),
    RfcParametros_Interes DECIMAL(18,2),
    RfcParametros_Reservado50 VARCHAR(50),
    RfcParametros_MensajeFactura VARCHAR(250),
    RfcParametros_Reservado52 VARCHAR(50),
    RfcParametros_Reservado53 VARCHAR(50),
    RfcParametros_Reservado54 VARCHAR(50),
    RfcParametros_Reservado55 VARCHAR(50),
    RfcParametros_Url VARCHAR(250),
    RfcParametros_Reservado57 VARCHAR(50),
    RfcParametros_IvaIncluido2 CHAR(1),
    RfcParametros_TasaIva DECIMAL(18,2),
    RfcParametros_NumPac INT,
    RfcParametros_UsuarioPac VARCHAR(50),
    RfcParametros_PswPac VARCHAR(50),
    RfcParametros_ServidorRed VARCHAR(100),
    RfcParametros_Reservado64 VARCHAR(50),
    RfcParametros_CalleExp VARCHAR(100),
    RfcParametros_NumeroExp VARCHAR(20),
    RfcParametros_ColoniaExp VARCHAR(60),
    RfcParametros_CiudadExp VARCHAR(10),
    RfcParametros_CodigoPostalExp VARCHAR(10),
    RfcParametros_MunicipioExp VARCHAR(60),
    RfcParametros_RegimenFiscal INT,
    RfcParametros_FormaPago INT,
    RfcParametros_MetodoPago INT,
    RfcParametros_RegimenFiscalTxt VARCHAR(100),
    RfcParametros_FormaPagoTxt VARCHAR(100),
    RfcParametros_MetodoPagoTxt VARCHAR(100),
    RfcParametros_TipoCambio DECIMAL(18,4),
    RfcParametros_UltimoCliente INT,
    RfcParametros_RazonSocial VARCHAR(150),
    RfcParametros_Autorizado CHAR(1),
    RfcParametros_Demo CHAR(1),
    RfcParametros_FechaOperacion DATETIME,
    RfcParametros_TablaIva INT,
    RfcParametros_CaracterIva VARCHAR(10),
    RfcParametros_Reservado85 VARCHAR(50),
    RfcParametros_Reservado86 VARCHAR(50),
    RfcParametros_Reservado87 VARCHAR(50),
    RfcParametros_Reservado88 VARCHAR(50),
    RfcParametros_Reservado89 VARCHAR(50),
    RfcParametros_Reservado90 VARCHAR(50),
    RfcParametros_RegimenFiscal33 VARCHAR(100),
    RfcParametros_FormaPago33 VARCHAR(100),
    RfcParametros_MetodoPago33 VARCHAR(100),
    RfcParametros_UsoCfdi33 VARCHAR(100),
    RfcParametros_RfcPac VARCHAR(13),
    RfcParametros_Reservado96 VARCHAR(50),
    RfcParametros_DiasVigencia INT
)
GO
CREATE TABLE RfcVersion (
    RfcVersion_Vector CHAR(100)
)
GO
CREATE TABLE rfcConceptos (
    rfcConceptos_ClaveConcepto VARCHAR(10) NOT NULL PRIMARY KEY,
    rfcConceptos_Descripcion VARCHAR(250),
    rfcConceptos_Precio DECIMAL(18,4),
    rfcConceptos_Unidad VARCHAR(20),
    rfcConceptos_ClaveSat VARCHAR(10),
    rfcConceptos_UnidadSat VARCHAR(10),
    rfcConceptos_Cuenta VARCHAR(30),
    rfcConceptos_DesClaveSat VARCHAR(150),
    rfcConceptos_DesUnidadSat VARCHAR(150)
)
GO
CREATE TABLE RfcCiudades (
    RfcCiudades_ClaveCiudad VARCHAR(10) NOT NULL PRIMARY KEY,
    RfcCiudades_Ciudad VARCHAR(60),
    RfcCiudades_Estado VARCHAR(60),
    RfcCiudades_Pais VARCHAR(60)
)
GO
CREATE TABLE RfcSuc (
    RfcSuc_Cve CHAR(3) NOT NULL PRIMARY KEY,
    RfcSuc_Nombre VARCHAR(60),
    RfcSuc_Servidor VARCHAR(100)
)
GO
CREATE TABLE RfcIvas (
    RfcIvas_ClaveIva VARCHAR(5) NOT NULL PRIMARY KEY,
    RfcIvas_Tasa DECIMAL(18,2)
)
GO
CREATE TABLE RfcClientes (
    RfcClientes_Cli VARCHAR(10) NOT NULL PRIMARY KEY,
    RfcClientes_ClaveRfc VARCHAR(13),
    RfcClientes_Curp VARCHAR(20),
    RfcClientes_Nombre VARCHAR(150),
    RfcClientes_Domicilio VARCHAR(100),
    RfcClientes_Colonia VARCHAR(60),
    RfcClientes_Cp VARCHAR(10),
    RfcClientes_Telefono VARCHAR(30),
    RfcClientes_Contacto VARCHAR(60),
    RfcClientes_Origen VARCHAR(10),
    RfcClientes_Folio VARCHAR(20),
    RfcClientes_Tipo CHAR(1),
    RfcClientes_Status CHAR(1),
    RfcClientes_Reservado13 VARCHAR(50),
    RfcClientes_Email VARCHAR(100),
    RfcClientes_Num VARCHAR(20),
    RfcClientes_Mun VARCHAR(60),
    RfcClientes_Email2 VARCHAR(100),
    RfcClientes_Reservado18 VARCHAR(50),
    RfcClientes_Ciudad VARCHAR(60),
    RfcClientes_Estado VARCHAR(60),
    RfcClientes_Pais VARCHAR(60),
    RfcClientes_Reservado22 VARCHAR(50),
    RfcClientes_Reservado23 VARCHAR(50),
    RfcClientes_Reservado24 VARCHAR(50),
    RfcClientes_Reservado25 VARCHAR(50)
)
GO
CREATE TABLE RfcFacturas (
    RfcFacturas_Folio INT NOT NULL,
    RfcFacturas_Rfc VARCHAR(13),
    RfcFacturas_Fecha DATETIME,
    RfcFacturas_Subtotal DECIMAL(18,2),
    RfcFacturas_Iva DECIMAL(18,2),
    RfcFacturas_Propina DECIMAL(18,2),
    RfcFacturas_Importe6 DECIMAL(18,2),
    RfcFacturas_Importe7 DECIMAL(18,2),
    RfcFacturas_FolioNota INT,
    RfcFacturas_Status CHAR(1),
    RfcFacturas_Referencia INT,
    RfcFacturas_Reservado11 VARCHAR(50),
    RfcFacturas_Reservado12 VARCHAR(50),
    RfcFacturas_MetodoPago VARCHAR(10),
    RfcFacturas_CadenaOriginal VARCHAR(MAX),
    RfcFacturas_Sello VARCHAR(MAX),
    RfcFacturas_FechaDocumento DATETIME,
    RfcFacturas_NoCertificado VARCHAR(20),
    RfcFacturas_NumAprobacion VARCHAR(20),
    RfcFacturas_AnoAprobacion VARCHAR(4),
    RfcFacturas_Serie VARCHAR(10),
    RfcFacturas_SubtotalTicket DECIMAL(18,2),
    RfcFacturas_Estado VARCHAR(5),
    RfcFacturas_FechaAlta DATETIME,
    RfcFacturas_Tipo CHAR(1),
    RfcFacturas_Cli VARCHAR(10),
    RfcFacturas_Cancelada CHAR(1),
    RfcFacturas_Uuid VARCHAR(40),
    RfcFacturas_FechaTimbrado DATETIME,
    RfcFacturas_CodigoQr VARCHAR(MAX),
    RfcFacturas_CadenaSat VARCHAR(MAX),
    RfcFacturas_SelloSat VARCHAR(MAX),
    RfcFacturas_CertificadoSat VARCHAR(MAX),
    RfcFacturas_Importe33 DECIMAL(18,2),
    RfcFacturas_TipoCambio DECIMAL(18,4),
    RfcFacturas_Reservado35 VARCHAR(50),
    RfcFacturas_FormaPago VARCHAR(10),
    RfcFacturas_CtaPago VARCHAR(10),
    RfcFacturas_Origen VARCHAR(5),
    RfcFacturas_Reservado39 VARCHAR(50),
    RfcFacturas_FechaTicket DATETIME,
    RfcFacturas_Descuento DECIMAL(18,2),
    RfcFacturas_Reservado42 VARCHAR(50)
)
GO
CREATE TABLE RfcCardex (
    RfcCardex_Folio INT NOT NULL,
    RfcCardex_Rfc VARCHAR(13),
    RfcCardex_Fecha DATETIME,
    RfcCardex_Status CHAR(1),
    RfcCardex_Clave VARCHAR(30),
    RfcCardex_Descripcion VARCHAR(250),
    RfcCardex_Cantidad DECIMAL(18,4),
    RfcCardex_Unitario DECIMAL(18,4),
    RfcCardex_Unidad VARCHAR(20),
    RfcCardex_TabIva VARCHAR(5)
)
GO
CREATE TABLE RfcEnv (
    RfcEnv_Fecha DATETIME,
    RfcEnv_Tipo CHAR(1),
    RfcEnv_Cli VARCHAR(10),
    RfcEnv_Nombre VARCHAR(150),
    RfcEnv_Email VARCHAR(100),
    RfcEnv_Asunto VARCHAR(250),
    RfcEnv_Mensaje VARCHAR(250)
)
GO
-- Tickets taken into invoices made elsewhere (several tickets to one invoice).
CREATE TABLE RfcFacturasTkt (
    RfcFacturasTkt_Factura INT NOT NULL,
    RfcFacturasTkt_Tkt INT NOT NULL
)
GO
-- Counters: F for invoice folios, R for references.
CREATE TABLE RfcFolios (
    RfcFolios_Clave CHAR(1) NOT NULL PRIMARY KEY,
    RfcFolios_Numero INT NOT NULL
)
GO
INSERT INTO RfcFolios VALUES ('F', 0);
INSERT INTO RfcFolios VALUES ('R', 0);
GO
CREATE VIEW vwRfcFacturas AS
SELECT
    F.RfcFacturas_Folio AS aFactura,
    F.RfcFacturas_Fecha AS aFecha,
    F.RfcFacturas_Rfc AS aRfc,
    C.RfcClientes_Nombre AS aNombre,
    F.RfcFacturas_Subtotal AS aSubtotal,
    F.RfcFacturas_Iva AS aIva,
    F.RfcFacturas_Propina AS aPropina,
    F.RfcFacturas_Descuento AS aDescuento,
    F.RfcFacturas_Subtotal + F.RfcFacturas_Iva AS aTotal,
    F.RfcFacturas_FolioNota AS aFolioNota,
    F.RfcFacturas_Status AS aStatus,
    F.RfcFacturas_Referencia AS aReferencia,
    F.RfcFacturas_MetodoPago AS aMetodoPago,
    F.RfcFacturas_CadenaOriginal AS aCadenaOriginal,
    F.RfcFacturas_Sello AS aSello,
    F.RfcFacturas_FechaDocumento AS aFechaDocumento,
    F.RfcFacturas_NoCertificado AS aNoCertificado,
    F.RfcFacturas_NumAprobacion AS aNumAprobacion,
    F.RfcFacturas_AnoAprobacion AS aAnoAprobacion,
    F.RfcFacturas_SubtotalTicket AS aSubtotalTicket,
    F.RfcFacturas_FechaAlta AS aFechaAlta,
    F.RfcFacturas_Cli AS aCli,
    F.RfcFacturas_FormaPago AS aFormaPago,
    F.RfcFacturas_TipoCambio AS aTipoCambio,
    F.RfcFacturas_Serie AS aSerie,
    F.RfcFacturas_Tipo AS aTipo,
    F.RfcFacturas_FechaTimbrado AS aFechaTimbrado,
    F.RfcFacturas_CodigoQr AS aCodigoQr,
    F.RfcFacturas_CadenaSat AS aCadenaSat,
    F.RfcFacturas_SelloSat AS aSelloSat,
    F.RfcFacturas_CertificadoSat AS aCertificadoSat,
    F.RfcFacturas_FechaTicket AS aFechaTicket,
    C.RfcClientes_Domicilio AS aDomicilio,
    C.RfcClientes_Colonia AS aColonia,
    C.RfcClientes_Cp AS aCp,
    C.RfcClientes_Email AS aEmail,
    C.RfcClientes_Num AS aNum,
    C.RfcClientes_Mun AS aMun,
    C.RfcClientes_Ciudad AS aCiudad,
    C.RfcClientes_Estado AS aEstado,
    C.RfcClientes_Pais AS aPais,
    C.RfcClientes_Curp AS aCurp,
    F.RfcFacturas_CtaPago AS aCtaPago,
    F.RfcFacturas_Origen AS aOrigen,
    F.RfcFacturas_Cancelada AS aCancelada,
    F.RfcFacturas_Estado AS aEstadoFactura,
    C.RfcClientes_ClaveRfc AS aRfcCliente,
    F.RfcFacturas_Uuid AS aUuid
FROM RfcFacturas F
LEFT JOIN RfcClientes C ON C.RfcClientes_Cli = F.RfcFacturas_Cli
GO
CREATE VIEW vwTkt AS
SELECT RfcFacturasTkt_Factura AS aFactura, RfcFacturasTkt_Tkt AS aTkt
FROM RfcFacturasTkt
GO
CREATE VIEW vwRfcCardex AS
SELECT
    RfcCardex_Clave AS aClave,
    RfcCardex_Descripcion AS aDescripcion,
    RfcCardex_Cantidad AS aCantidad,
    RfcCardex_Unitario AS aUnitario,
    RfcCardex_Cantidad * RfcCardex_Unitario AS aExtension,
    RfcCardex_Unidad AS aUnidad,
    RfcCardex_TabIva AS aTabIva,
    '' AS aCveSat,
    '' AS aUniSat,
    '' AS aCtaPred,
    '' AS aStaSku,
    '' AS aTabIva2,
    '' AS aDesCveSat,
    '' AS aDesUniSat,
    '' AS aPorcIva,
    '' AS aSku,
    '' AS aUni2,
    '' AS aDsc2,
    '' AS aTraslados,
    '' AS aBase,
    '' AS aTipoFactor,
    '' AS aTasaOCuota,
    '' AS aImpuesto,
    '' AS aImporte,
    '' AS aDescuento
FROM RfcCardex
GO
CREATE VIEW vwRfcFacturaWeb AS
SELECT
    F.RfcFacturas_Folio AS aNumeroFactura,
    F.RfcFacturas_Cli AS aCli,
    F.RfcFacturas_Serie AS aSerie,
    F.RfcFacturas_Fecha AS aFecha,
    F.RfcFacturas_Uuid AS aUuid,
    F.RfcFacturas_FechaTimbrado AS aFechaTimbrado,
    F.RfcFacturas_NoCertificado AS aNoCertificado,
    F.RfcFacturas_Sello AS aSello,
    F.RfcFacturas_SelloSat AS aSelloSat,
    F.RfcFacturas_CadenaSat AS aCadenaSat,
    F.RfcFacturas_CertificadoSat AS aCertificadoSat,
    F.RfcFacturas_FolioNota AS aFolioNota,
    F.RfcFacturas_Rfc AS aRfc,
    C.RfcClientes_Nombre AS aNombre,
    D.RfcCardex_Clave AS aClave,
    D.RfcCardex_Descripcion AS aDescripcion,
    D.RfcCardex_Cantidad AS aCantidad,
    D.RfcCardex_Unitario AS aUnitario,
    D.RfcCardex_Unidad AS aUnidad,
    D.RfcCardex_Cantidad * D.RfcCardex_Unitario AS aExtension,
    F.RfcFacturas_Subtotal AS aSubtotal,
    F.RfcFacturas_Descuento AS aDsc,
    F.RfcFacturas_Iva AS aIva,
    F.RfcFacturas_Subtotal + F.RfcFacturas_Iva AS aTotal,
    '' AS aDesCveSat,
    '' AS aDesUniSat,
    '' AS aTraslados,
    '' AS aBase,
    '' AS aImpuesto,
    '' AS aTipoFactor,
    '' AS aTasaOCuota,
    '' AS aImporte,
    '' AS aDescuento,
    0x AS aJpg
FROM RfcCardex D
JOIN RfcFacturas F ON F.RfcFacturas_Folio = D.RfcCardex_Folio AND F.RfcFacturas_Tipo = 'F'
LEFT JOIN RfcClientes C ON C.RfcClientes_Cli = F.RfcFacturas_Cli
GO
CREATE PROCEDURE dbo.FolioRfc AS
BEGIN
    SET NOCOUNT ON;
    UPDATE RfcFolios SET RfcFolios_Numero = RfcFolios_Numero + 1 WHERE RfcFolios_Clave = 'F';
    SELECT RfcFolios_Numero FROM RfcFolios WHERE RfcFolios_Clave = 'F';
END
GO
CREATE PROCEDURE dbo.FolioRef AS
BEGIN
    SET NOCOUNT ON;
    UPDATE RfcFolios SET RfcFolios_Numero = RfcFolios_Numero + 1 WHERE RfcFolios_Clave = 'R';
    SELECT RfcFolios_Numero FROM RfcFolios WHERE RfcFolios_Clave = 'R';
END
GO
