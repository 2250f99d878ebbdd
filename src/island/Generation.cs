/*
 * Builds a random grass–rabbit–wolf food chain and moves it forward one generation per Life call,
 * with rabbits eating grass and wolves eating rabbits. The constructor draws each starting count
 * from one Random, from 0 up to one below its Max limit, and each rate from [0, 1). It then stores
 * copies of the three populations for ToStringInit. CheckGeneration tells whether all three are
 * still alive.
 */
using System;
using System.Linq;

namespace island
{
    public class Generation
    {
        public int GenerationCount=0;
        public TGrass Grass; 
        public Animal Rabbit;
        public Animal Wolf;
        public TGrass InitGrass;
        public Animal InitRabbit;
        public Animal InitWolf;

        private int MaxGrass = 200;
        private int MaxRabbit = 500;
        private int MaxWolf = 50;

        public Generation()
        {// конструктор Generation
            Random rnd = new Random();
            Grass = new TGrass(rnd.Next(MaxGrass), rnd.NextDouble());
            Rabbit = new Animal(rnd.Next(MaxRabbit), rnd.NextDouble(), rnd.NextDouble(), rnd.NextDouble());
            Wolf = new Animal(rnd.Next(MaxWolf), rnd.NextDouble(), rnd.NextDouble(), rnd.NextDouble());
            // Copies, so ToStringInit still reports the starting counts after Life has run.
            InitGrass = Grass.Copy();
            InitRabbit = Rabbit.Copy();
            InitWolf = Wolf.Copy();
        }

        public Int64 CheckGeneration()
        { // в популяции 
            // Returns the total of the three counts only while every one is positive; 0 means at
            // least one population has died out.
            if (Grass.Count > 0 && Rabbit.Count > 0 && Wolf.Count > 0)
                return Grass.Count + Rabbit.Count + Wolf.Count;
            return 0;// популяция вымерла           
        }

        public void Life()
        {// смена поколений 
            // трава растет
            Grass.Grow();
            // кролики умирают
            Rabbit.Dead();
            // растения скушаны
            Grass.Count = Rabbit.Eat(Grass.Count);
            // размножение 
            Rabbit.Born();
            // Wolves eat after rabbits breed, so this generation's newborn rabbits are food too;
            // the rabbits left over become the new rabbit count.
            Rabbit.Count = Wolf.Eat(Rabbit.Count);
            Wolf.Born();
            // Wolves breed before dying, so the death rate also applies to the newborn wolves.
            Wolf.Dead();
            GenerationCount++;
        }
        public override String ToString()
        {
            return "про траву: " + Grass.ToString() + '\n' + "про кроликов: " + Rabbit.ToString() + '\n' + "про волков: " + Wolf.ToString();
        }
        public string ToStringInit()
        {
            return  "ТРАВА: " + InitGrass.ToString() + '\n' + "КРОЛИКИ: " + InitRabbit.ToString() + '\n' + "ВОЛКИ: " + InitWolf.ToString();
        }
    }
}
