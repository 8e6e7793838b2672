-- Branch sales database BDWeb: tickets (WebCta) and their items (WebCdx).

CREATE TABLE WebCta (
    WebCta_Fol CHAR(6) NOT NULL PRIMARY KEY,
    WebCta_Suc CHAR(3),
    WebCta_Fecha DATETIME,
    WebCta_SubtotalBruto DECIMAL(18,2),
    WebCta_Descuento DECIMAL(18,2),
    WebCta_Subtotal DECIMAL(18,2),
    WebCta_Iva DECIMAL(18,2),
    WebCta_Total DECIMAL(18,2),
    WebCta_Propina DECIMAL(18,2),
    WebCta_Personas INT,
    WebCta_Subtotal2 DECIMAL(18,2),
    WebCta_Descuento2 DECIMAL(18,2),
    WebCta_Mesa VARCHAR(10),
    WebCta_FormaPago VARCHAR(60),
    WebCta_Cajero VARCHAR(30),
    WebCta_Localidad VARCHAR(5)
)
GO
CREATE TABLE WebCdx (
    WebCdx_Fol CHAR(6) NOT NULL,
    WebCdx_Plu VARCHAR(30),
    WebCdx_Descripcion VARCHAR(250),
    WebCdx_Cantidad DECIMAL(18,4),
    WebCdx_UnitarioNeto DECIMAL(18,4),
    WebCdx_Unidad VARCHAR(20),
    WebCdx_Caracter VARCHAR(10),
    WebCdx_StaSku CHAR(1),
    WebCdx_ClaveSat VARCHAR(10),
    WebCdx_UnidadSat VARCHAR(10),
    WebCdx_TablaIva VARCHAR(5),
    WebCdx_ClaveSatDes VARCHAR(150),
    WebCdx_UnidadSatDes VARCHAR(150),
    WebCdx_PorcIva DECIMAL(18,2),
    WebCdx_Sku VARCHAR(30),
    WebCdx_Unitario2 DECIMAL(18,4),
    WebCdx_Descuento2 DECIMAL(18,4)
)
GO
CREATE VIEW vwCta AS
SELECT WebCta_Fol AS aFol, WebCta_Subtotal AS aNet, WebCta_Iva AS aIva
FROM WebCta
GO
CREATE VIEW vwCdx AS
SELECT
    WebCdx_Fol AS aFol,
    WebCdx_Plu AS aPlu,
    WebCdx_Descripcion AS aDes,
    WebCdx_Cantidad AS aCan,
    WebCdx_UnitarioNeto AS aUniNet,
    WebCdx_Unidad AS aUnd,
    WebCdx_Caracter AS aCar,
    WebCdx_StaSku AS aStaSku,
    WebCdx_ClaveSat AS aCveSat,
    WebCdx_UnidadSat AS aUniSat,
    WebCdx_TablaIva AS aTabIva,
    WebCdx_ClaveSatDes AS aCveSatDes,
    WebCdx_UnidadSatDes AS aUniSatDes,
    WebCdx_PorcIva AS aPorcIva,
    WebCdx_Sku AS aSku,
    WebCdx_Unitario2 AS aUni2,
    WebCdx_Descuento2 AS aDsc2
FROM WebCdx
GO
