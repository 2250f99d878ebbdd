using System;

namespace island
{
    /// <summary>
    /// Grass population whose count grows each generation by Count * kGrow, rounded.
    /// </summary>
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
        public void Grow()
        {
            try
            {
                // Growth is rounded to Int16, so once Count * kGrow passes 32767 the conversion
                // throws and the catch caps Count at Int16.MaxValue.
                Count=Count+Convert.ToInt16(Count * kGrow);
            }
            catch(Exception e)
            {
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
