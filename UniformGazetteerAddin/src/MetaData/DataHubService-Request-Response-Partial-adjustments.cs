using System.ServiceModel;

namespace UniformGazetteerAddin.MetaData
{
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class ListDataSetsResponse
    {

        [System.ServiceModel.MessageBodyMemberAttribute(Name="ListDataSetsResponse", Namespace="http://datahub.zalletia.com/", Order=0)]
        public ListDataSetsResponseBody Body;
        
        public ListDataSetsResponse()
        {
        }
        
        public ListDataSetsResponse(ListDataSetsResponseBody Body)
        {
            this.Body = Body;
        }
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class ListSubscribedDataSetsRequest
    {

        [System.ServiceModel.MessageBodyMemberAttribute(Name="ListSubscribedDataSets", Namespace="http://datahub.zalletia.com/", Order=0)]
        public ListSubscribedDataSetsRequestBody Body;
        
        public ListSubscribedDataSetsRequest()
        {
        }

        public ListSubscribedDataSetsRequest(ListSubscribedDataSetsRequestBody Body)
        {
            this.Body = Body;
        }
    }
}
