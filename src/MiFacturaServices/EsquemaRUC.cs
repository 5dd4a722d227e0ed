/*
 * Nested classes that map a SOAP reply to a RUC query onto objects for XmlSerializer: Envelope
 * holds Body, Body holds ConsultaRucResponse, and that holds ResultadoRuc with the fields read
 * back. Each element and attribute is matched by the local name given in its attribute. Elements
 * absent from the reply leave their property at its default, usually null.
 */
using System.Xml.Serialization;

namespace MiFacturaServices
{
    public class EsquemaRUC
    {
        /// <summary>
        /// Carries the taxpayer data of the reply; every field except Ruc stays a string, so codes
        /// and descriptions are kept exactly as sent.
        /// </summary>
        [XmlRoot(ElementName = "resultadoRuc")]
        public class ResultadoRuc
        {
            /// <summary>
            /// Nullable so a reply without a ruc element leaves null instead of zero.
            /// </summary>
            [XmlElement(ElementName = "ruc")]
            public int? Ruc { get; set; }
            [XmlElement(ElementName = "codigoRespuesta")]
            public string CodigoRespuesta { get; set; }
            [XmlElement(ElementName = "razonSocial")]
            public string RazonSocial { get; set; }
            [XmlElement(ElementName = "codigoEstadoRuc")]
            public string CodigoEstadoRuc { get; set; }
            [XmlElement(ElementName = "descripcionEstadoRuc")]
            public string DescripcionEstadoRuc { get; set; }
            [XmlElement(ElementName = "facturadorElectronico")]
            public string FacturadorElectronico { get; set; }
        }

        [XmlRoot(ElementName = "consultaRucResponse")]
        public class ConsultaRucResponse
        {
            [XmlElement(ElementName = "resultadoRuc")]
            public ResultadoRuc ResultadoRuc { get; set; }
            [XmlAttribute(AttributeName = "ns2")]
            public string Ns2 { get; set; }
            [XmlText]
            public string Text { get; set; }
        }

        [XmlRoot(ElementName = "Body")]
        public class Body
        {
            [XmlElement(ElementName = "consultaRucResponse")]
            public ConsultaRucResponse ConsultaRucResponse { get; set; }
        }

        [XmlRoot(ElementName = "Envelope")]
        public class Envelope
        {
            /// <summary>
            /// Typed as object because its content is never read, only accepted.
            /// </summary>
            [XmlElement(ElementName = "Header")]
            public object Header { get; set; }
            [XmlElement(ElementName = "Body")]
            public Body Body { get; set; }
            /// <summary>
            /// Catches an attribute literally named SOAP-ENV on the envelope element.
            /// </summary>
            [XmlAttribute(AttributeName = "SOAP-ENV")]
            public string SOAPENV { get; set; }
            [XmlText]
            public string Text { get; set; }
        }
    }
}
