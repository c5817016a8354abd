/*
 * Holds a barcode string and an X value read from a sampler response. Parse clears both first, so
 * a failed or short response leaves an empty barcode and an X of zero.
 */
using System;

using daltaRa.Common;


namespace daltaRa.Sampler
{
    public class SamplerBarcode
    {
        public string Barcode { get; set; }
        public double X { get; set; }


        public SamplerBarcode()
        {
            Clear();
        }

        public void Clear()
        {
            X = 0;
            Barcode = string.Empty;
        }


        public void Parse(SamplerResponse response)
        {
            Clear();
            if (response.CompletionCode != CompletionCode.SUCCESS)
                return;

            if (response.Values.Length < 2)
                return;

            X = Convert.ToDouble(response.Values[0]);

            // A zero reading stays zero; any other reading becomes 945 minus the raw value, so 300
            // gives 645.
            if (X != 0)
                X = Convert.ToDouble(945) - Convert.ToDouble(response.Values[0]);

            Barcode = response.Values[1];
        }

       
        public override string ToString()
        {
            return string.Format("Barcode={0} X={1}",Barcode,X);
        }

    }
}
