/*
 * Represents an identifier, screen or portfolio, with the type chosen from the symbol prefix in
 * the constructor. Each construction makes a new Guid unless the three-argument overload supplies
 * one, and Equals compares Name, Symbol, Type and Guid, so two tickers built separately from the
 * same symbol are not equal.
 */
using System;
using System.Collections.Generic;

namespace ScriptBuilder
{
    public class Ticker : IEquatable<Ticker>
    {
        public string Symbol { get; set; }
        public string Name { get; set; }
        public string Tooltip { get; set; }
        public TickerType Type { get; set; }
        public List<Ticker> Tickers { get; set; }
        public Guid Guid { get; set; }

        public enum TickerType
        {
            IDENTIFIER,
            SCREEN,
            PORTFOLIO
        };

        public Ticker(string symbol, string name)
        {
            this.Symbol = symbol;
            this.Name = name;
            this.Tooltip = symbol;
            this.Tickers = new List<Ticker>();          

            this.Guid = Guid.NewGuid();
            if (symbol.StartsWith("SCREEN:"))
            {
                this.Type = TickerType.SCREEN;
                this.Symbol = symbol;
                // Substring(7) drops the "SCREEN:" prefix, so "SCREEN:Tech" gets Name "Tech"
                // whatever name was passed.
                this.Name = symbol.Substring(7);
            }
            else if (symbol.StartsWith("PORT:"))
            {
                this.Type = TickerType.PORTFOLIO;
                this.Symbol = symbol;
                // Only an empty name is replaced: "PORT:Main" with "" gets Name "Main", while a
                // null name is kept.
                if (name == "")
                {
                    this.Name = symbol.Substring(5);
                }
            }
            else
            {
                this.Type = TickerType.IDENTIFIER;
            }

        }

        public Ticker(string symbol, string name, string guid) : this(symbol, name)
        {
            this.Guid = Guid.Parse(guid);
        }

        public override string ToString()
        {
            return this.Symbol;
        }

        public bool Equals(Ticker other)
        {
            if (other == null)
            {
                return false;
            }
            if (this.Name == other.Name && this.Symbol == other.Symbol && this.Type == other.Type && this.Guid == other.Guid)
            {
                return true;
            }
            return false;
        }
    }
}
