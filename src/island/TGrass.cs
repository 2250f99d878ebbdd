/*
 * Holds an amount of grass that Grow raises by a fixed fraction each generation, and resets the
 * amount to a fixed cap when that step throws.
 */
using System;

namespace island
{
    public class TGrass
    {
        public Int64 Count;
        private double kGrow;
        private string mes;
        public TGrass(int c, double kGrow)
        {
            Count = c;
            this.kGrow = kGrow;
        }
        public TGrass Copy() { return (TGrass)MemberwiseClone(); }
        public void Grow()
        {
            // For example, Count 100 with kGrow 0.3 grows to 130.
            try
            {
                // Growth is rounded to Int64, as wide as Count.
                Count=Count+Convert.ToInt64(Count * kGrow);
            }
            catch(Exception e)
            {
                // On any exception, for example an overflow in the conversion, the message is kept
                // in mes and Count becomes Int16.MaxValue (32767).
                mes = e.Message;
                Count = Int16.MaxValue;
            }
        }
        public override String ToString()
        {
            string s = string.Format("Grass count:  {0} +  Grass grow:  {1:}", Count, kGrow);
            return s;
        }
    }
}
