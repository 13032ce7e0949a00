''' <summary>
''' Declares the data source for the extractor: one call returns the pharmacy's own data, and each
''' other call returns the lines of one kind of export file (sales, purchases, stock, bags, orders,
''' portfolios, commissions, clients, transmissions, promotions). Every line query takes the same
''' four arguments: the input parameters, a DatosFarmacia of the type ObtenerDatosFarmacia returns,
''' a list of marketplace filters and a list of custom filters. Each returns a list of that file's
''' own line or header-detail type. An implementation can therefore be swapped without changing
''' callers, as long as it keeps these signatures.
''' </summary>
Public Interface IRepositorio

    Function ObtenerDatosFarmacia() As DatosFarmacia
    Function ObtenerLineasVentas(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroVentasDetalleCabecera)
    Function ObtenerLineasCompras(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroComprasDetalleCabecera)
    Function ObtenerLineasStock(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroStockLineas)
    Function ObtenerLineasBolsas(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroBolsasDetalleCabecera)
    Function ObtenerLineasPedidos(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroPedidosDetalleCabecera)
    Function ObtenerLineasCarteras(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroCarterasDetalleCabecera)
    Function ObtenerLineasEncargos(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroEncargosLineas)
    Function ObtenerLineasClientes(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroClientesLineas)
    Function ObtenerLineasTransmisiones(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroTransmisionesDetalleCabecera)
    Function ObtenerLineasPromociones(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroPromocionesLineas)

End Interface
