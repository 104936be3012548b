namespace IxbeRa.JalreRia.Flowers.ServicesClient {
    using System;
    
    
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="IIFlowerService")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public interface IIFlowerService {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IIFlowerService/GetFlowerTypes", ReplyAction="http://tempuri.org/IIFlowerService/GetFlowerTypesResponse")]
        IxbeRa.JalreRia.Flowers.BusinessEntities.TipoFlor[] GetFlowerTypes();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IIFlowerService/GetFlowerColors", ReplyAction="http://tempuri.org/IIFlowerService/GetFlowerColorsResponse")]
        IxbeRa.JalreRia.Flowers.BusinessEntities.ColorFlor[] GetFlowerColors();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IIFlowerService/GetFlowerGrades", ReplyAction="http://tempuri.org/IIFlowerService/GetFlowerGradesResponse")]
        IxbeRa.JalreRia.Flowers.BusinessEntities.CalidadFlor[] GetFlowerGrades();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IIFlowerService/GetFlowerVarietiesByTipoCodigo", ReplyAction="http://tempuri.org/IIFlowerService/GetFlowerVarietiesByTipoCodigoResponse")]
        IxbeRa.JalreRia.Flowers.BusinessEntities.VariedadFlor[] GetFlowerVarietiesByTipoCodigo(string TipoCodigo);

        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IIFlowerService/GetThinFlowerVarieties", ReplyAction="http://tempuri.org/IIFlowerService/GetThinFlowerVarietiesResponse")]
        IxbeRa.JalreRia.Flowers.BusinessEntities.ThinVariedadFlor[] GetThinFlowerVarieties();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IIFlowerService/GetFlowerSpecificationWithPPCodes", ReplyAction="http://tempuri.org/IIFlowerService/GetFlowerSpecificationWithPPCodesResponse")]
        IxbeRa.JalreRia.Flowers.BusinessEntities.FlowerSpecification GetFlowerSpecificationWithPPCodes(string flowerCode, string flowerColorGroupCode, string flowerColorCode, string flowerVarietyCode);

        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IIFlowerService/GetJalreRiaFlowerSpecification", ReplyAction="http://tempuri.org/IIFlowerService/GetJalreRiaFlowerSpecificationResponse")]
        IxbeRa.JalreRia.Flowers.BusinessEntities.FlowerSpecification GetJalreRiaFlowerSpecification(string productCode);

        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IIFlowerService/GetJalreRiaFlowersSpecifications", ReplyAction="http://tempuri.org/IIFlowerService/GetJalreRiaFlowersSpecificationsResponse")]
        IxbeRa.JalreRia.Flowers.BusinessEntities.FlowerSpecification[] GetJalreRiaFlowersSpecifications(string[] productCodes);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IIFlowerService/GetFlowerComercialSpecificationsByComercialCodes", ReplyAction="http://tempuri.org/IIFlowerService/GetFlowerComercialSpecificationsByComercialC" +
            "odesResponse")]
        IxbeRa.JalreRia.Flowers.BusinessEntities.FlowerSpecification[] GetFlowerComercialSpecificationsByComercialCodes(string[] productCodes);
    }
}
