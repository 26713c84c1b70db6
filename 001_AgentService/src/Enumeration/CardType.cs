/*
 * Card type codes 26 to 38; CardTypeUnknown reuses the value 36 instead of having a value of its
 * own.
 */
namespace Agent_Service.Enumeration
{
    internal enum CardType : short
    {
        CardType26 = 26,
        CardType27,
        CardType28,
        CardType29,
        CardType30,
        CardType31,
        CardType32,
        CardType33,
        CardType34,
        CardType35,
        CardType36,
        CardType37,
        CardType38,

        CardTypeUnknown = CardType36,
    }
}
