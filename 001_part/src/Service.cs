/*
 * Exposes one ASMX SOAP operation that takes no input, keeps no state, and always returns the same
 * constant string.
 */
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;

[WebService(Namespace = "http://tempuri.org/")]
[WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
public class Service : System.Web.Services.WebService {
    public Service () {
    }

    [WebMethod]
    public string HelloWorld() {
        return "Hello World";
    }
 
}
