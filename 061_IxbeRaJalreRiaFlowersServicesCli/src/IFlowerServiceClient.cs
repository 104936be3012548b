#pragma warning disable 1591

namespace IxbeRa.JalreRia.Flowers.ServicesClient {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class IFlowerServiceClient : System.ServiceModel.ClientBase<IIFlowerService>, IIFlowerService {
        public IFlowerServiceClient() {
        }
        
        public IFlowerServiceClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public IFlowerServiceClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public IFlowerServiceClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public IFlowerServiceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public IxbeRa.JalreRia.Flowers.BusinessEntities.TipoFlor[] GetFlowerTypes() {
            return base.Channel.GetFlowerTypes();
        }
        
        public IxbeRa.JalreRia.Flowers.BusinessEntities.ColorFlor[] GetFlowerColors() {
            return base.Channel.GetFlowerColors();
        }
        
        public IxbeRa.JalreRia.Flowers.BusinessEntities.CalidadFlor[] GetFlowerGrades() {
            return base.Channel.GetFlowerGrades();
        }
        
        public IxbeRa.JalreRia.Flowers.BusinessEntities.VariedadFlor[] GetFlowerVarietiesByTipoCodigo(string TipoCodigo) {
            return base.Channel.GetFlowerVarietiesByTipoCodigo(TipoCodigo);
        }

        public IxbeRa.JalreRia.Flowers.BusinessEntities.ThinVariedadFlor[] GetThinFlowerVarieties() {
            return base.Channel.GetThinFlowerVarieties();
        }
        
        public IxbeRa.JalreRia.Flowers.BusinessEntities.FlowerSpecification GetFlowerSpecificationWithPPCodes(string flowerCode, string flowerColorGroupCode, string flowerColorCode, string flowerVarietyCode) {
            return base.Channel.GetFlowerSpecificationWithPPCodes(flowerCode, flowerColorGroupCode, flowerColorCode, flowerVarietyCode);
        }
        
        public IxbeRa.JalreRia.Flowers.BusinessEntities.FlowerSpecification GetJalreRiaFlowerSpecification(string productCode) {
            return base.Channel.GetJalreRiaFlowerSpecification(productCode);
        }
        
        public IxbeRa.JalreRia.Flowers.BusinessEntities.FlowerSpecification[] GetJalreRiaFlowersSpecifications(string[] productCodes) {
            return base.Channel.GetJalreRiaFlowersSpecifications(productCodes);
        }
        
        public IxbeRa.JalreRia.Flowers.BusinessEntities.FlowerSpecification[] GetFlowerComercialSpecificationsByComercialCodes(string[] productCodes) {
            return base.Channel.GetFlowerComercialSpecificationsByComercialCodes(productCodes);
        }
    }
}
#pragma warning restore 1591
