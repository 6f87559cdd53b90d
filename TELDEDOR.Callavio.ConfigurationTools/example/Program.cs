/*
 * Prints the name and integer value of each LayerIndex member.
 */
using System;
using TELDEDOR.Callavio.ConfigurationTools;

static class Program
{
    static void Main()
    {
        foreach (LayerIndex layer in Enum.GetValues(typeof(LayerIndex)))
            Console.WriteLine($"{layer} = {(int)layer}");
    }
}
