/*
 * Builds the cash count for closing the register by comparing the amounts counted by the cashier
 * with the totals the system recorded per payment method. The constructor sums the counted notes
 * into ImportEfectivo. ActivateWhenOpen then reads the system totals from the movement repository,
 * pairs each with a counted row, and fills in the difference and the running totals.
 * AgregarMDPFaltantes then appends a zero row for each configured electronic payment concept that
 * had no movement, and the finished list is exposed through CobrosTotales.
 */
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using CalmeFen.POS.App_GlobalResources;
using CalmeFen.POS.Helper.Validator;
using CalmeFen.POS.Model;
using CalmeFen.POS.Repository;

namespace CalmeFen.POS.Helpers
{
    public class HelperArqueoDeCaja
    {
        #region Props
        decimal _importEfectivo;
        public decimal ImportEfectivo
        {
            get { return _importEfectivo; }
            set { _importEfectivo = value; }
        }

        decimal _importTarjeta;
        public decimal ImportTarjeta
        {
            get { return _importTarjeta; }
            set { _importTarjeta = value; }
        }

        /// <summary>
        /// Optional rows already counted by the user, matched to system totals by payment method
        /// name; the rows that match are updated in place.
        /// </summary>
        ObservableCollection<CobElectrCierreDeCaja> _resumenCobros;
        public ObservableCollection<CobElectrCierreDeCaja> ResumenCobros
        {
            get { return _resumenCobros; }
            set { _resumenCobros = value; }
        }

        /// <summary>
        /// Holds the ObservableCollection&lt;CobElectrCierreDeCaja&gt; built by ActivateWhenOpen,
        /// typed as object.
        /// </summary>
        object _cobrosTotales;
        public object CobrosTotales
        {
            get { return _cobrosTotales; }
            set { _cobrosTotales = value; }
        }

        // Variables para almacenar los totales
        decimal _totalEfectivoAuditado;
        decimal _totalEfectivoSistema;
        decimal _totalTarjetasAuditado;
        decimal _totalTarjetasSistema;
        decimal _totalAuditado;
        decimal _totalSistema;

        public decimal TotalAuditado
        {
            get { return _totalAuditado; }
            set { _totalAuditado = value; }
        }

        public decimal TotalSistema
        {
            get { return _totalSistema; }
            set { _totalSistema = value; }
        }
        public decimal TotalEfectivoSistema
        {
            get { return _totalEfectivoSistema; }
            set { _totalEfectivoSistema = value; }
        }
        public decimal TotalTarjetasAuditado
        {
            get { return _totalTarjetasAuditado; }
            set { _totalTarjetasAuditado = value; }
        }
        public decimal TotalTarjetasSistema
        {
            get { return _totalTarjetasSistema; }
            set { _totalTarjetasSistema = value; }
        }
        #endregion

        #region Ctor
        public HelperArqueoDeCaja(ObservableCollection<EfectivoCierreDeCaja> billetes, ObservableCollection<CobElectrCierreDeCaja> resumenCobros = null)
        {
            _resumenCobros = resumenCobros;

            _billetes = billetes;
            // Summing before ActivateWhenOpen matters, because new cash rows take their counted
            // amount from ImportEfectivo.
            SumBilletes();

            ActivateWhenOpen();
        }

        ObservableCollection<EfectivoCierreDeCaja> _billetes;
        #endregion
        public void SumBilletes()
        {
            if (_billetes != null)
            {
                // Adds each note row's amount to the current ImportEfectivo without resetting it,
                // so calling this again after the constructor counts the notes a second time.
                foreach (var b in _billetes)
                {
                    ImportEfectivo += b.EFEC_IMPORTE;
                }
            }
        }
        public void ActivateWhenOpen()
        {
            var Repositorio = new RepRegistroMovimientoCaja();
            // Each item carries a payment method name and the system total recorded for it.
            var TotalesMovimiento = Repositorio.GetTotalByPaymentMethod(General.GetContext());

            ObservableCollection<CobElectrCierreDeCaja> CobrosTotales = new ObservableCollection<CobElectrCierreDeCaja>();
            // Without user rows, every method gets a fresh row below.
            if (ResumenCobros == null)
            {
                ResumenCobros = new ObservableCollection<CobElectrCierreDeCaja>();
            }

            foreach (var item in TotalesMovimiento)
            {
                CobElectrCierreDeCaja ce = ResumenCobros.Cast<CobElectrCierreDeCaja>()
                    .Where(d => d.ELEC_NOMBRE == item.COBR_FORMA_DE_PAGO).FirstOrDefault();

                if (ce == null)
                {
                    ce = new CobElectrCierreDeCaja();
                    // A method with no counted row gets the counted cash total if it is cash, and
                    // ImportTarjeta otherwise.
                    if (item.COBR_FORMA_DE_PAGO == HelperCobro.K_PAGO_EFECTIVO)
                    {
                        ce.ELEC_IMPORTE = ImportEfectivo;
                    }
                    else
                    {
                        ce.ELEC_IMPORTE = ImportTarjeta;
                    }
                    ce.ELEC_NOMBRE = item.COBR_FORMA_DE_PAGO;
                }

                ce.ELEC_IMPORTE_SISTEMA = item.COBR_TOTAL_A_PAGAR;
                // A positive value means more was counted than recorded: counted 1000 against a
                // system total of 1200 gives -200.
                ce.ELEC_IMPORTE_DIFERENCIA = ce.ELEC_IMPORTE - ce.ELEC_IMPORTE_SISTEMA;

                // The cash totals are assigned, while the card totals accumulate across every
                // non-cash method. ELEC_IMPORTE and ELEC_IMPORTE_SISTEMA must hold values here
                // because .Value is read.
                if (item.COBR_FORMA_DE_PAGO == HelperCobro.K_PAGO_EFECTIVO)
                {
                    _totalEfectivoAuditado = ce.ELEC_IMPORTE.Value;
                    _totalEfectivoSistema = ce.ELEC_IMPORTE_SISTEMA.Value;
                }
                else
                {
                    _totalTarjetasAuditado += ce.ELEC_IMPORTE.Value;
                    _totalTarjetasSistema += ce.ELEC_IMPORTE_SISTEMA.Value;
                }
                TotalAuditado += ce.ELEC_IMPORTE.Value;
                TotalSistema += ce.ELEC_IMPORTE_SISTEMA.Value;

                CobrosTotales.Add(ce);
            }

            // Runs after the loop, so only methods without movements are added.
            AgregarMDPFaltantes(CobrosTotales);
            
            this._cobrosTotales = CobrosTotales;
        }

        public void AgregarMDPFaltantes(ObservableCollection<CobElectrCierreDeCaja> cobrosTotales)
        {
           // Loads all configured electronic payment concepts; the filter 1=1 selects every row.
           var conceptosCobroElectronico = RepConceptoCobroElectronico.GetInstances(General.GetContext(), "1=1").ToList();
           bool agregar = false;
            for (int i = 0; i < conceptosCobroElectronico.Count; i++)
            {
                agregar = true;
                // Compares names with exact, case-sensitive string equality. For example, concepts
                // A, B and C checked against rows A and C add one zero row, for B.
                for (int j = 0; j < cobrosTotales.Count; j++)
                {
                    if(cobrosTotales[j].ELEC_NOMBRE == conceptosCobroElectronico[i].CDCE_NOMBRE)
                    {
                        agregar = false;
                    }
                }
                if (agregar)
                {
                    var nuevoCobro = new CobElectrCierreDeCaja();
                    nuevoCobro.ELEC_NOMBRE = conceptosCobroElectronico[i].CDCE_NOMBRE;
                    nuevoCobro.ELEC_IMPORTE = 0;
                    nuevoCobro.ELEC_IMPORTE_SISTEMA = 0;
                    nuevoCobro.ELEC_IMPORTE_DIFERENCIA = 0;
                    cobrosTotales.Add(nuevoCobro);
                }
            }
        }
        
    }
}
