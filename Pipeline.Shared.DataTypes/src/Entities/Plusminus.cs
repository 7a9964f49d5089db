/*
 * Plain classes with no serialization attributes that model a house's option list. plusminus holds
 * a version, house code, name and series, plus an array of options. Each option has a code, a
 * description and arrays of products and supplemental products. Each product carries quantity,
 * waste, rounding and total figures, a cost, phase and group codes, and one parameter id/value
 * pair. Because nothing sets names, serializers use each lower-case property name as written.
 */
namespace Pipeline.Shared.DataTypes.Entities
{
    public class plusminus
    {
        public string version { get; set; }
        public string housecode { get; set; }
        public string housename { get; set; }
        public string series { get; set; }
        public plusminusOption[] option { get; set; }

    } //plusminus
    public class plusminusOption
    {
        public string code { get; set; }
        public string description { get; set; }
        public plusminusOptionProduct[] products { get; set; }
        public plusminusOptionProduct[] supplentalproducts { get; set; }
    } //plusminusOption
    public class plusminusOptionProduct
    {
        public string name { get; set; }
        public string product_code { get; set; }
        public string product_description { get; set; }
        public decimal product_qnt { get; set; }
        public string product_unit { get; set; }
        public decimal product_waste { get; set; }
        public decimal product_qnt_waste { get; set; }
        public decimal product_qnt_rounding { get; set; }
        public decimal product_qnt_total { get; set; }
        /// <summary>
        /// Cost is text while the quantity fields are decimal, so it has to be parsed before any
        /// arithmetic.
        /// </summary>
        public string product_cost { get; set; }
        public decimal phase_code { get; set; }
        public string group_code { get; set; }
        public plusminusOptionProductParameters parameters { get; set; }
    } //plusminusOptionProduct
    public class plusminusOptionProductParameters
    {
        /// <summary>
        /// Although the wrapper's name is plural, only one parameter fits here, since the property
        /// is a single object and not an array.
        /// </summary>
        public plusminusOptionProductParametersParameter parameter { get; set; }
    }//plusminusOptionProductParameters
    public class plusminusOptionProductParametersParameter
    {
        public string id { get; set; }
        public string value { get; set; }
    }//plusminusOptionProductParametersParameter
}
