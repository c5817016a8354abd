using System;

namespace daltaRa.Common
{
    /// <summary>
    /// Holds rack placement data for the deck, plus three shared strings that start empty and are
    /// visible to the whole program.
    /// </summary>
    public class Rack_Info
    {
        public static string AccBin = string.Empty;
        public static string AccNeedleStation = string.Empty;
        public static string AccProbeDispenser = string.Empty;

        /// <summary>
        /// Every field is a value type or an immutable string, so a field-by-field copy gives a
        /// fully independent object.
        /// </summary>
        public class Rack_Data
        {
            public string ClassName;	// raw/test, etc...
            public string ClassID;		// corresponds to vial info						
            public int Index;					// index into rack_st array, tells which to process
            public int Deck_pos;			// the deck position
            public int Mat_Span;			// span in mat, 2=1 deck position, 4 = 2 deck positions, etc
            public float LeftMargin;	// left edge of the rack in deck position, 
            public float RightMargin; // right edge, includes the wall thickness.
            public float LeftOverlap;// left overlap between deck positions, in mm
            public float RightOverlap;//right overlap
            public float MinObjHeight;
            public float MaxObjHeight;

            /// <summary>
            /// Any field added to Rack_Data must also be copied here and in DoClone, or copies will
            /// silently lose it.
            /// </summary>
            public Rack_Data Clone()
            {
                Rack_Data temp = new Rack_Data();
                temp.ClassName = this.ClassName;	// raw/test, etc...
                temp.ClassID = this.ClassID;		// corresponds to vial info						
                temp.Index = this.Index;					// index into rack_st array, tells which to process
                temp.Deck_pos = this.Deck_pos;			// the deck position
                // By this rule, a span of 6 covers 3 deck positions.
                temp.Mat_Span = this.Mat_Span;			// span in mat, 2=1 deck position, 4 = 2 deck positions, etc
                temp.LeftMargin = this.LeftMargin;	// left edge of the rack in deck position, 
                temp.RightMargin = this.RightMargin; // right edge, includes the wall thickness.
                temp.LeftOverlap = this.LeftOverlap;// left overlap between deck positions, in mm
                temp.RightOverlap = this.RightOverlap;//right overlap
                temp.MinObjHeight = this.MinObjHeight;
                temp.MaxObjHeight = this.MaxObjHeight;
                return temp;
            }
        }

        /// <summary>
        /// Static form of Clone with the same field list; a null rdi throws on the first field
        /// read.
        /// </summary>
        public static Rack_Data DoClone(Rack_Data rdi)
        {
            Rack_Data temp = new Rack_Data();
            temp.ClassName = rdi.ClassName;	// raw/test, etc...
            temp.ClassID = rdi.ClassID;		// corresponds to vial info						
            temp.Index = rdi.Index;					// index into rack_st array, tells which to process
            temp.Deck_pos = rdi.Deck_pos;			// the deck position
            temp.Mat_Span = rdi.Mat_Span;			// span in mat, 2=1 deck position, 4 = 2 deck positions, etc
            temp.LeftMargin = rdi.LeftMargin;	// left edge of the rack in deck position, 
            temp.RightMargin = rdi.RightMargin; // right edge, includes the wall thickness.
            temp.LeftOverlap = rdi.LeftOverlap;// left overlap between deck positions, in mm
            temp.RightOverlap = rdi.RightOverlap;//right overlap
            temp.MinObjHeight = rdi.MinObjHeight;
            temp.MaxObjHeight = rdi.MaxObjHeight;
            return temp;

        }

    }
}
