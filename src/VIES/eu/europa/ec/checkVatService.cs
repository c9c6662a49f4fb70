/*
 * Calls the EU VIES checkVat SOAP operation to check a VAT number for a country. The constructor
 * takes the endpoint address from the application settings, so the address can be changed in
 * configuration. checkVat sends the two identifiers and copies the answer back into its ref
 * parameters, returning the request date. The two event-args classes hold only an error, a cancel
 * flag and the caller's state.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace GARMERIA.eu.europa.ec
{
    /// <summary>
    /// SOAP client of the EU's VIES service; its address comes from the application settings.
    /// </summary>
    [WebServiceBinding(Name = "checkVatBinding", Namespace = "urn:ec.europa.eu:taxud:vies:services:checkVat")]
    public class checkVatService : SoapHttpClientProtocol
    {
        public checkVatService()
        {
            // Each new instance reads the current setting, so a changed configuration takes effect
            // on the next client created.
            Url = Properties.Settings.Default.eu_europa_ec_checkVatService;
        }

        /// <summary>
        /// Sends countryCode and vatNumber; valid, name and address are out-only (IsOut), filled from the answer.
        /// </summary>
        [SoapDocumentMethod("", RequestNamespace = "urn:ec.europa.eu:taxud:vies:services:checkVat:types", ResponseNamespace = "urn:ec.europa.eu:taxud:vies:services:checkVat:types", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("requestDate", DataType = "date")]
        public DateTime checkVat(ref string countryCode, ref string vatNumber, [In, Out] ref bool valid, [In, Out] ref string name, [In, Out] ref string address)
        {
            // Only countryCode and vatNumber are sent; the incoming values of valid, name and
            // address are ignored.
            object[] results = Invoke("checkVat", new object[] { countryCode, vatNumber });
            // Index 0 holds the returned requestDate, and indexes 1 to 5 follow the parameter
            // order.
            countryCode = (string)results[1];
            vatNumber = (string)results[2];
            valid = (bool)results[3];
            name = (string)results[4];
            address = (string)results[5];
            return (DateTime)results[0];
        }
    }

    /// <summary>
    /// Carries no answer values, only what the base class stores.
    /// </summary>
    public class checkVatCompletedEventArgs : AsyncCompletedEventArgs
    {
        internal checkVatCompletedEventArgs(Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
        }
    }

    public class checkVatApproxCompletedEventArgs : AsyncCompletedEventArgs
    {
        internal checkVatApproxCompletedEventArgs(Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
        }
    }
}
