// The WCF client of the document-attachment configuration service (its service reference), with
// only the types and members that GarmetroDocAthHelper uses.
using System.Runtime.Serialization;
using System.ServiceModel;

namespace GarmetroDocAttachServiceProxy.GarmetroDocAttachService
{
    /// <summary>
    /// Each operation sends and receives message contracts, so the request's ServiceContext travels
    /// as a SOAP header while the _In and _Out records make up the message bodies.
    /// </summary>
    [ServiceContract]
    public interface Docattach_latestSrv
    {
        [OperationContract]
        GetInt_docath_get_configserviceResponse GetInt_docath_get_configservice(GetInt_docath_get_configserviceRequest request);
    }

    [MessageContract]
    public class GetInt_docath_get_configserviceRequest
    {
        /// <summary>
        /// The caller fills these four strings; they go in the SOAP header and are kept apart from
        /// the body fields.
        /// </summary>
        [MessageHeader] public ServiceContext ServiceContext;
        [MessageBodyMember] public Int_docath_get_configservice__hseg_In Int_docath_get_configservice__hseg_In;
    }

    [MessageContract]
    public class GetInt_docath_get_configserviceResponse
    {
        [MessageBodyMember] public Int_docath_get_configservice__hseg_Out Int_docath_get_configservice__hseg_Out;
    }

    [DataContract]
    public class ServiceContext
    {
        [DataMember] public string OrginizationalUnit, RequestID, Role, User;
    }

    [DataContract]
    public class Int_docath_get_configservice__hseg_In
    {
        [DataMember] public string Ctxt_docath_component, Servertype, Dummyparam1_in, Dummyparam2_in, Dummyparam3_in, Dummyparam4_in, Dummyparam5_in;
    }

    [DataContract]
    public class Int_docath_get_configservice__hseg_Out
    {
        [DataMember] public string Actioniffileexist, Def_dest_pat, Servername, Subfolder, Upload_pwd, Upload_username;
    }

    public class GetInt_docattach_save_serviceRequest { }

    public class GetInt_docattach_save_serviceResponse { }

    public class Docattach_latestSrvClient : ClientBase<Docattach_latestSrv>, Docattach_latestSrv
    {
        // The address stands until the caller sets Endpoint.Address.
        public Docattach_latestSrvClient() : base(new BasicHttpBinding(), new EndpointAddress("http://localhost:8733/DocAttach")) { }

        /// <summary>
        /// Forwards the request unchanged over the ClientBase channel, which uses the
        /// BasicHttpBinding and the address the client holds.
        /// </summary>
        public GetInt_docath_get_configserviceResponse GetInt_docath_get_configservice(GetInt_docath_get_configserviceRequest request) =>
            Channel.GetInt_docath_get_configservice(request);
    }
}
