-- Stand-in for the pharmacy database engines: the tables that ConexionAccess and ConexionSQL read,
-- in SQLite's form (dates as 'yyyy-MM-dd HH:mm:ss' text in DATETIME columns), with the company row
-- and the tax-rate row that the extractor needs to start.
CREATE TABLE Empresa (IdEmpresa INTEGER PRIMARY KEY, RazonSocial TEXT, NIF TEXT, NFarmacia DECIMAL,
  IdComunidadAutonoma INTEGER, CP TEXT, NumLicencia TEXT, MarketplaceUsuario TEXT, MarketplaceClave TEXT);
CREATE TABLE Impuestos (Ejercicio INTEGER PRIMARY KEY, IVA0 DECIMAL, IVA1 DECIMAL, IVA2 DECIMAL, IVA3 DECIMAL,
  RecargoEq0 DECIMAL, RecargoEq1 DECIMAL, RecargoEq2 DECIMAL, RecargoEq3 DECIMAL);
CREATE TABLE Proveedores (IdProveedor INTEGER PRIMARY KEY, CodProveedor INTEGER, Nombre TEXT, Tipo TEXT);
CREATE TABLE Usuarios (IdUsuario INTEGER PRIMARY KEY, CodUsuario INTEGER, Nombre TEXT);
CREATE TABLE Perfiles (IdPerfil INTEGER PRIMARY KEY, Nombre TEXT);
CREATE TABLE Familias (IdFamilia INTEGER PRIMARY KEY, CodFamilia INTEGER, Nombre TEXT);
CREATE TABLE Categorias (IdCategoria INTEGER PRIMARY KEY, CodCategoria INTEGER, Nombre TEXT);
CREATE TABLE Laboratorios (CodLaboratorio TEXT PRIMARY KEY, Nombre TEXT);
CREATE TABLE Clientes (IdCliente INTEGER PRIMARY KEY, CodCliente INTEGER, Nombre TEXT, Genero TEXT,
  FNacimiento DATETIME, CP TEXT, FAlta DATETIME, FBaja DATETIME, Telefono TEXT, Movil TEXT, Email TEXT,
  Direccion TEXT, Localidad TEXT, Provincia TEXT, IdPerfil INTEGER, Marketing TEXT, CIP TEXT, DNI TEXT,
  PermiteDescuentos TEXT, DtoPorDefecto DECIMAL, UltVenta DATETIME, Creditos DECIMAL, Depositos DECIMAL,
  LOPD TEXT, Clave TEXT, PuntosFidelidad DECIMAL, EstadoCivil TEXT);
CREATE TABLE Articulos (IdArticulo INTEGER PRIMARY KEY, CNArticulo TEXT, Denominacion TEXT, Empresa INTEGER,
  Stock INTEGER, Minimo INTEGER, Lote INTEGER, Ten INTEGER, IdProveedor INTEGER, UltCotejo DATETIME,
  Caducidad DATETIME, Ubicacion TEXT, IdFamilia INTEGER, IdCategoria INTEGER, IdSubCategoria INTEGER,
  Inclusion INTEGER, Exclusion INTEGER, Tipo TEXT, Tags TEXT, Observaciones TEXT, PVP DECIMAL,
  PVPNotific DECIMAL, PVP2 DECIMAL, PValb DECIMAL, PC DECIMAL, PCM DECIMAL, MgAlb DECIMAL, MgPC DECIMAL,
  TipoImpuesto INTEGER, DtoMax DECIMAL, PVPUdMedida TEXT, Trabajado TEXT, EFP TEXT, Formula TEXT,
  Vacuna TEXT, Fecha_Alta DATETIME, Fecha_Baja DATETIME, UltEntrada DATETIME, UltSalida DATETIME,
  CodLaboratorio TEXT, CodGrTer TEXT, NombreGrTer TEXT, UnidadesEnvase INTEGER, CodigoBarras TEXT,
  GrHomogeneo TEXT, GrPrecioMen TEXT, ArtWeb TEXT);
CREATE TABLE Ventas (IdVenta INTEGER PRIMARY KEY, Anio INTEGER, Fecha DATETIME, Puesto INTEGER, Empresa INTEGER,
  PagoEfectivo TEXT, PagoTarjeta TEXT, Fidelizacion TEXT, IdCliente INTEGER, IdVendedor INTEGER,
  NumeroTiquet TEXT, PvpVenta DECIMAL, PvpFactVenta DECIMAL, ImporteBrutoVenta DECIMAL, DescuentoVenta DECIMAL,
  ImporteNetoVenta DECIMAL, Pago DECIMAL, ImporteFacturadoVenta DECIMAL, CMV DECIMAL, Beneficio DECIMAL,
  PtoFidVenta DECIMAL, PtoFidTotal DECIMAL, Observaciones TEXT);
CREATE TABLE VentasLineas (IdVenta INTEGER, NLinea INTEGER, Operacion TEXT, IdArticulo INTEGER, VL TEXT,
  RecetaElectronica TEXT, IdReceta TEXT, PActivoMarca TEXT, CNPrescrito TEXT, DenominacionPrescrita TEXT,
  IdDispensacion TEXT, IdEntidad INTEGER, CodEntidad TEXT, NombreEntidad TEXT, IdTipoAportacion INTEGER,
  CodigoTipoAportacion TEXT, NombreTipoAportacion TEXT, TsiTipoAportacion TEXT, PorcenTipoAport TEXT,
  Unidades INTEGER, PvpArticulo DECIMAL, PvpFactArticulo DECIMAL, ImporteBruto DECIMAL, Descuento DECIMAL,
  ImporteNeto DECIMAL, ImporteFacturado DECIMAL, CMVLinea DECIMAL, BeneficioLinea DECIMAL, Factura TEXT,
  StockIni INTEGER, StockFin INTEGER, Impuesto DECIMAL, LoteDatamatrix TEXT, CaducidadDatamatrix DATETIME,
  PRIMARY KEY (IdVenta, NLinea));
CREATE TABLE Albaranes (IdAlbaran INTEGER PRIMARY KEY, Anio INTEGER, IdProveedor INTEGER, Empresa INTEGER,
  NReferenciaAlb TEXT, TotalPVP DECIMAL, TotalPVAlb DECIMAL, TotalPC DECIMAL, TotalMgPC DECIMAL,
  TotalBeneficio DECIMAL, IdUsuario INTEGER, TipoAlb TEXT, OrigenAlb TEXT, FechaAlb DATETIME,
  FechaRecepcion DATETIME, FechaTransmision DATETIME, FechaAlta DATETIME, NFactura TEXT);
CREATE TABLE AlbaranesLineas (IdAlbaran INTEGER, NLinea INTEGER, IdArticulo INTEGER, Pedidas INTEGER,
  Bonificadas INTEGER, Recibidas INTEGER, PVP DECIMAL, PVAlb DECIMAL, PC DECIMAL, MgPC DECIMAL,
  TipoImpuesto INTEGER, Impuesto DECIMAL, RecEquiv DECIMAL, StockFinal INTEGER, PRIMARY KEY (IdAlbaran, NLinea));
CREATE TABLE Pedidos (IdPedido INTEGER PRIMARY KEY, NumeroPedido INTEGER, Fecha DATETIME, IdProveedor INTEGER,
  IdUsuario INTEGER, PvpPedido DECIMAL, PVAlbPedido DECIMAL, PCPedido DECIMAL, LP TEXT);
CREATE TABLE PedidosLineas (IdPedido INTEGER, NumeroLinea INTEGER, IdArticulo INTEGER, Pedidas INTEGER,
  Bonificadas INTEGER, PVP DECIMAL, PVAlb DECIMAL, PC DECIMAL, Impuesto DECIMAL, PRIMARY KEY (IdPedido, NumeroLinea));
CREATE TABLE Bolsas (IdBolsa INTEGER PRIMARY KEY, NumeroBolsa INTEGER, NombreBolsa TEXT, IdUsuario INTEGER,
  IdProveedor INTEGER, UltModifBolsa DATETIME);
CREATE TABLE BolsasLineas (IdBolsa INTEGER, NumeroLinea INTEGER, IdArticulo INTEGER, Cantidad INTEGER,
  Bonificadas INTEGER, PVP DECIMAL, PVAlb DECIMAL, PC DECIMAL, PRIMARY KEY (IdBolsa, NumeroLinea));
CREATE TABLE Carteras (IdCartera INTEGER PRIMARY KEY, NumeroCartera INTEGER, NombreCartera TEXT,
  Caracteristicas TEXT, ListasInteractivas TEXT, Proveedores TEXT, Laboratorios TEXT, Familias TEXT, Categorias TEXT);
CREATE TABLE CarterasLineas (IdCartera INTEGER, NumeroLinea INTEGER, IdProveedor INTEGER, Cantidad INTEGER,
  Retenido INTEGER, IdArticulo INTEGER, PRIMARY KEY (IdCartera, NumeroLinea));
CREATE TABLE Encargos (IdEncargo INTEGER PRIMARY KEY, NumeroEncargo INTEGER, Fecha DATETIME, IdArticulo INTEGER,
  Unidades INTEGER, IdVendedor INTEGER, IdCliente INTEGER, Motivo TEXT, IdProveedor INTEGER, Estado TEXT,
  FEntrega DATETIME, DiasCaducidad INTEGER, AlertaDev TEXT, FPedido DATETIME, FRecepcion DATETIME,
  FVenta DATETIME, FCaducidad DATETIME, FDevolucion DATETIME, Observaciones TEXT);
CREATE TABLE Transmisiones (IdTransmision TEXT PRIMARY KEY, FechaTrans DATETIME, IdProveedor INTEGER,
  TipoTransmision TEXT);
CREATE TABLE TransmisionesLineas (IdTransmision TEXT, IdArticulo INTEGER, Pedidas INTEGER, Servidas INTEGER,
  Incidencia TEXT, PRIMARY KEY (IdTransmision, IdArticulo));
CREATE TABLE Promociones (IdPromocion INTEGER PRIMARY KEY, NombrePromo TEXT, InicioPromo DATETIME,
  FinPromo DATETIME, HoraInicioPromo TEXT, HoraFinPromo TEXT, DiasPromo TEXT, TipoPromo INTEGER,
  ValorPromo DECIMAL, TipoProductosPromo INTEGER, ProductosPromo TEXT, LaboratorioPromo TEXT, FinExistencias INTEGER);

INSERT INTO Empresa (IdEmpresa, RazonSocial, NIF, NFarmacia, IdComunidadAutonoma, CP, NumLicencia)
  VALUES (1, 'Farmacia', 'B12345678', 1, 1, '28001', '1');
INSERT INTO Impuestos VALUES (2026, 0, 4, 10, 21, 0, 0.5, 1.4, 5.2);
