/*
 * Carries one product entry for an option: phase code, product, style and manufacturer names, a
 * double quantity and a parameter string. It is declared in the global namespace, so code uses it
 * without a using directive.
 */
using System.Xml.Serialization;

[System.Runtime.Serialization.DataContract(Namespace = "")]
public class OptionProduct
{
    [System.Runtime.Serialization.DataMember]
    public string PhaseCode { get; set; }

    [System.Runtime.Serialization.DataMember]
    public string ProductName { get; set; }

    [System.Runtime.Serialization.DataMember]
    public string StyleName { get; set; }

    [System.Runtime.Serialization.DataMember]
    public string ManufacturerName { get; set; }

    [System.Runtime.Serialization.DataMember]
    public double ProductQty { get; set; }

    [System.Runtime.Serialization.DataMember]
    public string ParameterString { get; set; }
}
