/*
 * Wraps a generated SOAP client that checks a VAT number. TestVATid passes the country code and
 * number by reference to checkVat, which fills the validity flag, name and address fields that the
 * read-only properties expose. Failures are caught and recorded in ErrorMessage rather than
 * thrown.
 */
using System;

namespace GARMERIA
{
    public class VIES
    {

        private eu.europa.ec.checkVatService _VIES;
        private string _version;
        public string Ver
        {
            get
            {
                return _version;
            }
        }
        private bool Platny;
        private string Jmeno;
        private string Adresa;
        private string Chyba;
        private Exception Vyjimka;
        private int _TimeOut;
        public string Name
        {
            get
            {
                return Jmeno;
            }
        }
        public string Address
        {
            get
            {
                return Adresa;
            }
        }
        public string ErrorMessage
        {
            get
            {
                return Chyba;
            }
        }
        public string IsValid
        {
            get
            {
                // Boolean.ToString gives "True" or "False", not a bool.
                return Platny.ToString();
            }
        }
        public int TimeOut
        {
            get
            {
                return _TimeOut;
            }
            set
            {
                // Values under 2000 ms are raised, so 500 becomes 2000, and the client is updated
                // to match.
                _TimeOut = Math.Max(2000, value);
                _VIES.Timeout = _TimeOut;
            }
        }

        public VIES()
        {
            _VIES = new eu.europa.ec.checkVatService();
            _version = "2.01";
            Platny = false;
            Jmeno = "";
            Adresa = "";
            Chyba = "";
            _TimeOut = 5000;
            // This static setting applies to every connection made through ServicePointManager in
            // the process, not just this client.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;

            // Replaces the 5000 above with the client's own timeout, so TimeOut reports the
            // client's value.
            _TimeOut = _VIES.Timeout;
        }

        public int TestVATid(string CountryCode, string VATid)//run the remote operation
        {
            // 1 means the call completed, not that the number is valid; check IsValid for that.
            int result = 1;

            try
            {
                _VIES.checkVat(ref CountryCode, ref VATid, ref Platny, ref Jmeno, ref Adresa);
                Chyba = "";
            }
            catch (Exception ex)
            {
                // This method does not reset the validity, name and address fields on failure.
                Vyjimka = ex;
                Chyba = "Communication error: " + ex.Message;
                result = -1;
            }

            return result;
        }
    }
}
