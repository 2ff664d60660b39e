namespace UniformGazetteerAddin.MetaData
{
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://datahub.zalletia.com/")]
    public partial class ListDataSetsResponseBody
    {
        public ListDataSetsResponseBody()
        {
        }
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Runtime.Serialization.DataContractAttribute()]
    public partial class ListSubscribedDataSetsRequestBody
    {
        public ListSubscribedDataSetsRequestBody()
        {
        }
    }
}
