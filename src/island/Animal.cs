/*
 * Models one population as a single count with three per-generation rates; Born, Dead and Eat each
 * change Count by its rate times Count, rounded to a whole number, and Eat also returns the food
 * left over.
 */
using System;

namespace island
{
    public class Animal
    {
        public Int64 Count;
        private double kDead;
        private double kBorn;
        private double kEatMeal;

        public Animal(int c, double kDead, double kBorn, double kEatMeal)
        {
            Count = c;
            this.kDead = kDead;
            this.kBorn = kBorn;
            this.kEatMeal = kEatMeal;
        }
        public Animal Copy() { return (Animal)MemberwiseClone(); }
        public void Born()
        {
            // Adds Count times kBorn, rounded; for example, 100 animals with kBorn 0.25 become
            // 125.
            Count = Count + Convert.ToInt32(Count * kBorn);
        }
        public void Dead()
        {
            Count = Count - Convert.ToInt32(Count * kDead);
            // Keeps the count from going negative.
            if (Count <= 0) Count = 0;
        }
        public Int64 Eat(Int64 Food)
        {
            Int32 tmp = Convert.ToInt32(Count * kEatMeal);
            if (Food >= tmp) Food = Food - tmp;
            else
            {
                // When food is short, the population shrinks to what the food can feed: 10 animals
                // at kEatMeal 0.5 need 5, so 3 food leaves 3 / 0.5 = 6 animals and no food.
                Count = Convert.ToInt32(Food / kEatMeal);
                Food = 0;
            }
            return Food;
        }

        public override String ToString()
        {
            string s = "";
            s = "Animal count: " + Count.ToString() + "kD: " + kDead.ToString() + "kB: " + kBorn.ToString() + "kE: " + kEatMeal.ToString();
            return s;
        }
    }
}
