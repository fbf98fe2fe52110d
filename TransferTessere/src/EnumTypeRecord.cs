namespace TransferTessere
{
    /// <summary>
    /// Table a pending record comes from: Abbonamento the card sales (RS_SMART_TESSERE), Rateo the
    /// balance changes (RS_TESSERE); Indefinito when there is none.
    /// </summary>
    public enum EnumTypeRecord
    {
        Indefinito,
        Abbonamento,
        Rateo
    }
}
