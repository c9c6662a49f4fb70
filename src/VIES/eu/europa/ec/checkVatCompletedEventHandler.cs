using System.CodeDom.Compiler;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace GARMERIA.eu.europa.ec
{
    [GeneratedCode("System.Web.Services", "4.7.3056.0")]
    public delegate void checkVatCompletedEventHandler(object sender, checkVatCompletedEventArgs e);
}
