/*
 * Holds a small record pairing an int index with a byte code, plus static helpers that each wrap
 * one framework call: get the executing assembly, combine or remove delegates, take a marshal
 * size, test a SafeHandle, convert to byte, concatenate strings, set stop bits or parity, close a
 * TcpClient, poll a NetworkStream, and write to a Stream or SerialPort. Each helper runs a loop
 * over an integer state in a switch, and a key test picks the branch. That test compares the XOR
 * of the two key arguments, less a per-method constant, with a counter that is reset to zero
 * first. Many transitions read two static arrays shared with the rest of the program,
 * ConnectionSettings.lookupTable and Custom.GarraTo.ComSerial.CharTable. Two helpers also write
 * into CharTable, so later reads of those slots anywhere see the changed values. DeviceHolder is a
 * separate field-only holder nested in the class.
 */
namespace Connectivity
{
    /// <summary>
    /// Only the constructor assigns the index and code, and they are stored inside a
    /// CodePageEncoder.PageState instance rather than in fields of this class; none of the static
    /// helpers below touch that instance.
    /// </summary>
    internal sealed class CodePageEntry
    {
        /// <summary>
        /// Returns the index given to the constructor, read back from the PageState; no copy or
        /// validation happens on the way out.
        /// </summary>
        [System.Runtime.CompilerServices.SpecialName]
        public int GetIndex()
        {
            return pageState.Index;
        }

        /// <summary>
        /// Returns the byte code given to the constructor, read from the same PageState as
        /// GetIndex.
        /// </summary>
        [System.Runtime.CompilerServices.SpecialName]
        public byte GetCode()
        {
            return pageState.Code;
        }

        /// <summary>
        /// Created with the object so the constructor can assign into it straight away; within this
        /// class only the constructor writes to it.
        /// </summary>
        private CodePageEncoder.PageState pageState = new CodePageEncoder.PageState();

        /// <summary>
        /// Stores both arguments unchanged with no range check, so a negative index is kept exactly
        /// as passed.
        /// </summary>
        public CodePageEntry(int index, byte code)
        {
            pageState.Index = index;
            pageState.Code = code;
        }

        /// <summary>
        /// Returns Assembly.GetExecutingAssembly() when state 5 is reached with key2 ^ key1 minus
        /// 68 equal to the counter; with the counter at zero that needs key2 ^ key1 == 68, e.g.
        /// key1 = 'A' (65) and key2 = 5 gives 65 ^ 5 = 68. Other paths set null in state 7 or move
        /// through table-driven states, and the method returns only from state 9.
        /// </summary>
        internal static System.Reflection.Assembly GetOwnAssembly(char key1, short key2)
        {
            // Both arrays are shared statics, so every state computed from them depends on their
            // current contents, including writes made by other helpers or by earlier calls to this
            // one.
            byte[] table = ConnectionSettings.lookupTable;

            char[] chars = Custom.GarraTo.ComSerial.CharTable;

            System.Reflection.Assembly result = null;

            // Starting at 4 resets the counter before the first key test can run.
            int state = 4;

            int counter = 0;

            while (true)
            {
                switch (state)
                {
                    // These states all lead into the key test in state 5.
                    case 0:
                    case 1:
                    case 10:
                        state = 5;
                        break;

                    // State 3 follows a successful lookup; raising the counter means a second pass
                    // through state 5 would need key2 ^ key1 to equal 69, not 68.
                    case 2:
                    case 3:
                        counter++;
                        goto case 8;

                    case 4:
                        counter = 0;
                        state = chars[195] - 35424;
                        break;

                    case 5:
                        // By C# precedence the test below is (mixed - 68) ^ counter, which is zero
                        // exactly when mixed - 68 equals counter.
                        int mixed = key2 ^ key1;

                        // Overwrites shared CharTable slot 120 with (old ^ key2) & 23, so the slot
                        // holds a value in 0..23 after this line, and any later read of that slot
                        // sees the new value.
                        Custom.GarraTo.ComSerial.CharTable[120] = (char)((Custom.GarraTo.ComSerial.CharTable[120] ^ key2) & 23);
                        state = ((mixed - 68 ^ counter) == 0) ? 11 : table[397] - table[71];
                        break;

                    case 7:
                        // Fallback branch: the result stays null and the next state comes from the
                        // char table.
                        result = null;
                        state = chars[145] - 41247;
                        break;

                    case 8:
                        // key2 * key2 + key2 is key2 * (key2 + 1), a product of two consecutive
                        // integers, so it is even for every short. It also fits in an int, since
                        // 32767 * 32768 is below int.MaxValue. This line therefore always picks
                        // chars[81] - 51009, and 10 is never chosen here.
                        state = (((key2 * key2 + key2) % 2) == 0) ? chars[81] - 51009 : 10;
                        break;

                    case 9:
                        // The only exit; whatever result holds at this point is returned, null
                        // included.
                        return result;

                    case 11:
                        // Gives the assembly that contains this code, not the caller's assembly.
                        result = System.Reflection.Assembly.GetExecutingAssembly();
                        state = 3;
                        break;

                    default:
                        state = 4;
                        break;
                }
            }
        }

        /// <summary>
        /// Chooses Combine or Remove by key: in state 6 with the counter at zero, key2 ^ key1 == 69
        /// calls Delegate.Combine(first, second), and 70 calls Delegate.Remove(first, second),
        /// because (70 - 69) ^ 0 = 1. Other values take a table-driven state. After Combine the
        /// path 1 → 7 → 3 reaches the return in state 9.
        /// </summary>
        internal static System.Delegate CombineDelegates<T0, T1>(T0 first, T1 second, char key1, short key2)
            where T0 : System.Delegate
            where T1 : System.Delegate
        {
            // Shared static arrays; the state after Remove and several other transitions depend on
            // their current contents.
            byte[] table = ConnectionSettings.lookupTable;

            char[] chars = Custom.GarraTo.ComSerial.CharTable;

            object result = null;

            // Starting at 8 resets the counter, then the next state comes from the lookup table.
            int state = 8;

            int counter = 0;

            // Only 0 or 17 in this method; it feeds the comparison in state 3.
            int weight = 0;

            while (true)
            {
                switch (state)
                {
                    case 0:
                        {
                            // Delegate.Combine returns the other argument when one is null, and
                            // null when both are null.
                            result = System.Delegate.Combine(first, second);
                            state = 1;
                            break;
                        }
                    case 1:
                        {
                            // The counter is raised after a successful combine, so a repeat of
                            // state 6 would need a different key value.
                            counter++;
                            goto case 7;
                        }
                    case 2:
                        {
                            // Delegate.Remove drops the last occurrence of second's invocation
                            // list from first and returns null when nothing remains.
                            result = System.Delegate.Remove(first, second);
                            state = chars[44] - 9229;
                            break;
                        }
                    case 7:
                        {
                            weight = 17;
                            goto case 3;
                        }
                    case 3:
                        {
                            // Overwrites shared CharTable slot 64 with (old - key2) & 251; the
                            // mask clears bit 2, so the stored value never has that bit set.
                            Custom.GarraTo.ComSerial.CharTable[64] = (char)((Custom.GarraTo.ComSerial.CharTable[64] - key2) & 251);
                            // With weight 17 this is 3570 > 510 - 119 = 391, and with weight 0 it
                            // is 3570 > 510; both hold, so this line always yields state 9 and the
                            // return.
                            state = 3570 > 510 - weight * 7 ? 9 : chars[165] - 47707;
                            break;
                        }
                    case 4:
                    case 5:
                        {
                            // Fallback branch that discards any delegate built so far.
                            result = null;
                            state = 1;
                            break;
                        }
                    case 6:
                        {
                            // Parsed as ((key2 ^ key1) - 69) ^ counter, so 0 means an exact match
                            // with the counter and 1 means a result one bit away from it.
                            switch ((key2 ^ key1) - 69 ^ counter)
                            {
                                case 0:
                                    state = 0;
                                    break;
                                case 1:
                                    state = 2;
                                    break;
                                default:
                                    state = table[89];
                                    break;
                            }
                            break;
                        }
                    case 8:
                        {
                            counter = 0;
                            state = table[215] - table[251];
                            break;
                        }
                    case 9:
                        {
                            // result only ever holds null or the Delegate returned by Combine or
                            // Remove, so the as-cast never turns a non-null value into null.
                            return result as System.Delegate;
                        }
                    case 10:
                    case 12:
                        {
                            state = 6;
                            break;
                        }
                    default:
                        {
                            state = table[299] - 125;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Boxes value and returns Marshal.SizeOf of it when state 5 is reached with key2 ^ key1
        /// minus 83 equal to the counter; with the counter at zero, e.g. key1 = 3 and key2 = 'P'
        /// (80) gives 80 ^ 3 = 83. Otherwise state 7 sets the result to 13. The method returns only
        /// from state 1.
        /// </summary>
        internal static int GetMarshalSize<T0>(T0 value, short key1, char key2)
        {
            byte[] table = ConnectionSettings.lookupTable;

            int result = 0;

            int check = 0;

            // Starting at 3 resets the counter; table[89] then sets where the loop goes next.
            int state = 3;

            int counter = 0;

            while (true)
            {
                switch (state)
                {
                    case 0:
                    case 6:
                    case 8:
                        {
                            // check is either still 0 or set by state 10 then state 2 to key2 *
                            // key2 + key2, which is even for any char. Overflow wraps modulo 2^32,
                            // which keeps parity. So table[242] is always taken, and state 5 is
                            // never reached from here.
                            state = (check % 2 == 0) ? table[242] : 5;
                            break;
                        }
                    case 1:
                        {
                            return result;
                        }
                    case 2:
                        {
                            // Completes key2 * key2 + key2 when entered from state 10.
                            check = key2 + check;
                            state = 6;
                            break;
                        }
                    case 3:
                        {
                            counter = 0;
                            state = table[89];
                            break;
                        }
                    case 5:
                        {
                            // Parsed as ((key2 ^ key1) - 83) ^ counter; only an exact match with
                            // the counter runs Marshal.SizeOf.
                            switch ((key2 ^ key1) - 83 ^ counter)
                            {
                                case 0:
                                    state = 11;
                                    break;
                                default:
                                    state = 7;
                                    break;
                            }
                            break;
                        }
                    case 7:
                        {
                            // Fallback result when the key test fails.
                            result = 13;
                            state = table[257] - 183;
                            break;
                        }
                    case 9:
                        {
                            state = table[89];
                            break;
                        }
                    case 10:
                        {
                            // The counter is raised after a successful size read, so a later key
                            // test would need key2 ^ key1 to equal 84.
                            counter++;
                            check = key2 * key2;
                            goto case 2;
                        }
                    case 11:
                        {
                            // Boxing happens here; Marshal.SizeOf throws ArgumentNullException for
                            // a null value and ArgumentException for a type it cannot marshal.
                            result = System.Runtime.InteropServices.Marshal.SizeOf((object)value);
                            state = 10;
                            break;
                        }
                    default:
                        {
                            state = 3;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Reads SafeHandle.IsInvalid when state 10 is reached with key1 ^ key2 minus 14 equal to
        /// the counter; with the counter at zero, e.g. key1 = 'A' (65) and key2 = 'O' (79) gives
        /// 14. State 11 sets false, and the method returns from state 0 or 7.
        /// </summary>
        internal static bool IsHandleInvalid<T0>(T0 handle, char key1, char key2)
            where T0 : System.Runtime.InteropServices.SafeHandle
        {
            byte[] table = ConnectionSettings.lookupTable;

            char[] chars = Custom.GarraTo.ComSerial.CharTable;

            bool result = false;

            int check = 0;

            // Starting at 3 resets the counter and goes straight to the key test in state 10.
            int state = 3;

            int counter = 0;

            while (true)
            {
                switch (state)
                {
                    case 0:
                    case 7:
                        {
                            return result;
                        }
                    case 2:
                        {
                            state = table[506] - 222;
                            break;
                        }
                    case 3:
                        {
                            counter = 0;
                            state = 10;
                            break;
                        }
                    case 4:
                        {
                            // The counter is raised and check becomes key2 * key2 + key2, which is
                            // even, before the table-driven step in state 2.
                            counter++;
                            check = key2 * key2;
                            check = key2 + check;
                            goto case 2;
                        }
                    case 5:
                    case 8:
                        {
                            state = 10;
                            break;
                        }
                    case 6:
                        {
                            // Reading IsInvalid on a null handle throws NullReferenceException.
                            result = handle.IsInvalid;
                            state = 4;
                            break;
                        }
                    case 9:
                        {
                            // check is 0 or even, as shown in state 4, so this always picks 7 and
                            // returns.
                            state = (check % 2 == 0) ? 7 : chars[203] - 58244;
                            break;
                        }
                    case 10:
                        {
                            // Parsed as ((key1 ^ key2) - 14) ^ counter; a mismatch hands control
                            // to a char-table state.
                            switch ((key1 ^ key2) - 14 ^ counter)
                            {
                                case 0:
                                    state = 6;
                                    break;
                                default:
                                    state = chars[242] - 3595;
                                    break;
                            }
                            break;
                        }
                    case 11:
                        {
                            // Fallback that reports the handle as valid.
                            result = false;
                            state = table[23];
                            break;
                        }
                    default:
                        {
                            state = chars[53] - 47841;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Converts value to a byte when state 2 is reached with key2 ^ key1 minus 83 equal to the
        /// counter; e.g. key1 = 3 and key2 = 'P' (80) gives 83. State 9 sets the result to 26. The
        /// method returns only from state 6.
        /// </summary>
        internal static byte ConvertToByte(int value, short key1, char key2)
        {
            byte[] table = ConnectionSettings.lookupTable;

            char[] chars = Custom.GarraTo.ComSerial.CharTable;

            byte result = 0;

            int check = 0;

            int state = 5;

            int counter = 0;

            while (true)
            {
                switch (state)
                {
                    case 0:
                    case 3:
                    case 11:
                        {
                            // check is 0 or key2 * key2 + key2 from state 10, which is even for
                            // any char, so this always picks chars[34] - 56338 and never state 2.
                            state = (check % 2 == 0) ? chars[34] - 56338 : 2;
                            break;
                        }
                    case 1:
                        {
                            // Convert.ToByte(int) throws OverflowException outside 0..255; 200
                            // becomes 200, while 256 or -1 throws.
                            result = System.Convert.ToByte(value);
                            state = table[420] - 127;
                            break;
                        }
                    case 2:
                        {
                            switch ((key2 ^ key1) - 83 ^ counter)
                            {
                                case 0:
                                    state = 1;
                                    break;
                                default:
                                    state = chars[195] - 35420;
                                    break;
                            }
                            break;
                        }
                    case 4:
                        {
                            state = table[321] - 136;
                            break;
                        }
                    case 5:
                        {
                            counter = 0;
                            // Starting from state 5 resets the counter before the table picks the
                            // next state.
                            state = table[141];
                            break;
                        }
                    case 6:
                        {
                            return result;
                        }
                    case 7:
                        {
                            state = 2;
                            break;
                        }
                    case 9:
                        {
                            // Fallback byte used when the key branch is not taken.
                            result = 26;
                            state = 10;
                            break;
                        }
                    case 10:
                        {
                            // The counter is raised after a conversion, and check is set to an
                            // even value before the table-driven step in state 4.
                            counter++;
                            check = key2 * key2;
                            check = key2 + check;
                            goto case 4;
                        }
                    default:
                        {
                            state = 5;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Converts a char to a byte when state 10 is reached with key1 ^ key2 minus 14 equal to
        /// the counter; e.g. 'A' (65) and 'O' (79) gives 14. A successful conversion then goes
        /// through 8, 5 and 11 to the return in state 4. A mismatch sets the result to 5 in state
        /// 1.
        /// </summary>
        internal static byte ConvertCharToByte(char value, char key1, char key2)
        {
            byte[] table = ConnectionSettings.lookupTable;

            char[] chars = Custom.GarraTo.ComSerial.CharTable;

            byte result = 0;

            int check = 0;

            int state = 3;

            int counter = 0;

            while (true)
            {
                switch (state)
                {
                    case 0:
                        {
                            state = chars[102] - 61245;
                            break;
                        }
                    case 1:
                        {
                            result = 5;
                            state = table[299] - table[125];
                            break;
                        }
                    case 2:
                    case 8:
                        {
                            // check starts as key2 * key2; state 5 adds key2, so it ends even for
                            // every char.
                            counter++;
                            check = key2 * key2;
                            goto case 5;
                        }
                    case 3:
                        {
                            counter = 0;
                            state = chars[78] - 42924;
                            break;
                        }
                    case 4:
                        {
                            return result;
                        }
                    case 5:
                    case 9:
                        {
                            check = key2 + check;
                            state = 11;
                            break;
                        }
                    case 7:
                        {
                            result = System.Convert.ToByte(value);
                            state = 8;
                            break;
                        }
                    case 10:
                        {
                            switch ((key1 ^ key2) - 14 ^ counter)
                            {
                                case 0:
                                    state = 7;
                                    break;
                                default:
                                    state = 1;
                                    break;
                            }
                            break;
                        }
                    case 11:
                        {
                            // check is even here, as shown in state 2, so this always returns
                            // through state 4 and never reaches state 10.
                            state = (check % 2 == 0) ? 4 : 10;
                            break;
                        }
                    default:
                        {
                            state = table[341] - 137;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Starting at 7 resets the counter and goes straight to the key test: if key1 ^ key2 is
        /// 64, e.g. key1 = 1 and key2 = 'A' (65), it concatenates first and second; otherwise a
        /// char-table state follows. After the concat, state 2 leads to state 0, whose test decides
        /// the next step.
        /// </summary>
        internal static string ConcatStrings<T0, T1>(T1 first, T0 second, int key1, char key2)
            where T0 : class
            where T1 : class
        {
            byte[] table = ConnectionSettings.lookupTable;

            char[] chars = Custom.GarraTo.ComSerial.CharTable;

            System.Collections.Generic.IEnumerable<char> result = null;

            int state = 7;

            int counter = 0;

            int total = 0;

            int offset = 0;

            while (true)
            {
                switch (state)
                {
                    case 0:
                        {
                            // With total 4052 and offset 438 this is 1013 < 1013 - 438 = 575,
                            // which is false, so the next state always comes from chars[32] -
                            // 60101.
                            state = 1013 < (total / 4 - offset)
                                ? 1
                                : chars[32] - 60101;
                            break;
                        }
                    case 1:
                        {
                            switch ((key1 ^ key2) - 64 ^ counter)
                            {
                                case 0:
                                    state = 8;
                                    break;
                                default:
                                    state = chars[219] - 60294;
                                    break;
                            }
                            break;
                        }
                    case 2:
                    case 9:
                        {
                            counter++;
                            total = 4052;
                            offset = 438;
                            goto case 0;
                        }
                    case 3:
                    case 10:
                        {
                            // Fallback that leaves the result null.
                            result = null;
                            state = 2;
                            break;
                        }
                    case 4:
                        {
                            state = 1;
                            break;
                        }
                    case 6:
                        {
                            // result holds either null or the string built by Concat, so this cast
                            // cannot fail.
                            return (string)(object)result;
                        }
                    case 7:
                        {
                            counter = 0;
                            state = 1;
                            break;
                        }
                    case 8:
                        {
                            // Each cast throws InvalidCastException for a non-null argument that
                            // is not a string; string.Concat treats null as empty, so (null, "x")
                            // gives "x" and (null, null) gives an empty string.
                            result = string.Concat((string)(object)first, (string)(object)second);
                            state = 2;
                            break;
                        }
                    default:
                        {
                            state = table[354] - table[53];
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Sets port.StopBits once the key branch leads to state 3 or 5. Starting at 0 hits the
        /// default, which resets the counter, and then state 2 tests key2 ^ key1 minus 25 against
        /// it, e.g. key1 = 'A' (65) and key2 = 88 gives 25. Both outcomes of that test continue
        /// through char-table states.
        /// </summary>
        internal static void SetStopBits<T0>(T0 port, System.IO.Ports.StopBits stopBits, char key1, short key2)
            where T0 : System.IO.Ports.SerialPort
        {
            char[] chars = Custom.GarraTo.ComSerial.CharTable;

            byte[] table = ConnectionSettings.lookupTable;

            int state = 0;

            int counter = 0;

            int total = 0;

            int offset = 0;

            while (true)
            {
                switch (state)
                {
                    case 1:
                    case 7:
                        {
                            state = table[103] - 242;
                            break;
                        }
                    case 2:
                        {
                            switch ((key2 ^ key1) - 25 ^ counter)
                            {
                                case 0:
                                    state = chars[4] - 5315;
                                    break;
                                default:
                                    state = chars[140] - 28756;
                                    break;
                            }
                            break;
                        }
                    case 3:
                    case 5:
                        {
                            // SerialPort rejects StopBits.None with ArgumentOutOfRangeException.
                            port.StopBits = stopBits;
                            goto case 6;
                        }
                    case 4:
                        {
                            return;
                        }
                    case 6:
                        {
                            counter++;
                            total = 224;
                            offset = 19;
                            goto case 8;
                        }
                    case 8:
                        {
                            // With total 224 and offset 19 this is 112 < 93, which is false, so
                            // after setting the stop bits the method always returns through state
                            // 4.
                            state = 112 < (total / 2 - offset)
                                ? chars[221] - 39644
                                : 4;
                            break;
                        }
                    default:
                        {
                            counter = 0;
                            state = 2;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Sets port.Parity in state 0, then returns through states 4, 1 and 2. Starting at 8
        /// resets the counter and runs the key test: key2 ^ key1 minus 103 must equal the counter,
        /// e.g. key1 = 100 and key2 = 3 gives 103. A mismatch goes to state 9 and then a char-table
        /// state.
        /// </summary>
        internal static void SetParity<T0>(T0 port, System.IO.Ports.Parity parity, short key1, int key2)
            where T0 : System.IO.Ports.SerialPort
        {
            byte[] table = ConnectionSettings.lookupTable;

            char[] chars = Custom.GarraTo.ComSerial.CharTable;

            int state = 8;

            int counter = 0;

            int check = 0;

            while (true)
            {
                switch (state)
                {
                    case 0:
                        {
                            port.Parity = parity;
                            goto case 4;
                        }
                    case 1:
                        {
                            state = 2;
                            break;
                        }
                    case 2:
                        {
                            // check is 0 or key1 * key1 + key1, which is even for any short, so
                            // this always returns through state 5.
                            state = (check % 2 == 0) ? 5 : chars[166] - 33064;
                            break;
                        }
                    case 3:
                    case 7:
                        {
                            switch ((key2 ^ key1) - 103 ^ counter)
                            {
                                case 0:
                                    state = table[5] - 216;
                                    break;
                                default:
                                    state = 9;
                                    break;
                            }
                            break;
                        }
                    case 4:
                    case 6:
                        {
                            // The counter is raised so a repeated key test would need key2 ^ key1
                            // to equal 104.
                            counter++;
                            check = key1 * key1;
                            check = key1 + check;
                            goto case 1;
                        }
                    case 5:
                        {
                            return;
                        }
                    case 9:
                        {
                            state = chars[202] - 22290;
                            break;
                        }
                    default:
                        {
                            counter = 0;
                            state = 3;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Closes the TcpClient when state 9 is reached with key2 ^ key1 minus 40 equal to the
        /// counter; e.g. key1 = 8 and key2 = 32 gives 40. On a mismatch the path 1 → 5 → 6 → 8
        /// returns without closing. After closing, 3 → 6 → 8 returns.
        /// </summary>
        internal static void CloseClient<T0>(T0 client, short key1, short key2)
            where T0 : System.Net.Sockets.TcpClient
        {
            char[] chars = Custom.GarraTo.ComSerial.CharTable;

            byte[] table = ConnectionSettings.lookupTable;

            int state = 0;

            int counter = 0;

            int check = 0;

            while (true)
            {
                switch (state)
                {
                    case 1:
                        {
                            state = 5;
                            break;
                        }
                    case 2:
                    case 7:
                        {
                            // TcpClient.Close disposes the client along with its underlying
                            // connection.
                            client.Close();
                            goto case 3;
                        }
                    case 3:
                    case 5:
                        {
                            counter++;
                            check = key1 * key1;
                            check = key1 + check;
                            state = 6;
                            break;
                        }
                    case 6:
                        {
                            // check is key1 * key1 + key1, even for every short, so this always
                            // returns through state 8 and state 9 is never reached from here.
                            state = (check % 2 == 0) ? 8 : 9;
                            break;
                        }
                    case 8:
                        {
                            return;
                        }
                    case 9:
                        {
                            switch ((key2 ^ key1) - 40 ^ counter)
                            {
                                case 0:
                                    state = table[15] - 243;
                                    break;
                                default:
                                    state = 1;
                                    break;
                            }
                            break;
                        }
                    default:
                        {
                            counter = 0;
                            state = chars[78] - 42925;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Reads stream.DataAvailable when state 7 or 10 is reached with key2 ^ key1 minus 33 equal
        /// to the counter; e.g. key1 = 1 and key2 = ' ' (32) gives 33. State 6 sets false and then
        /// returns through state 3.
        /// </summary>
        internal static bool HasDataAvailable<T0>(T0 stream, short key1, char key2)
            where T0 : System.Net.Sockets.NetworkStream
        {
            char[] chars = Custom.GarraTo.ComSerial.CharTable;

            byte[] table = ConnectionSettings.lookupTable;

            bool result = false;

            int state = 4;

            int counter = 0;

            int total = 0;

            int offset = 0;

            while (true)
            {
                switch (state)
                {
                    case 1:
                    case 8:
                        {
                            return result;
                        }
                    case 2:
                    case 9:
                        {
                            // DataAvailable throws ObjectDisposedException once the stream has
                            // been closed.
                            result = stream.DataAvailable;
                            state = chars[75] - 62290;
                            break;
                        }
                    case 3:
                        {
                            counter++;
                            total = 1698;
                            offset = 177;
                            // With total 1698 and offset 177 this is 849 < 672, which is false, so
                            // state 3 always returns through state 1.
                            state = 849 < (total / 2 - offset)
                                ? 7
                                : 1;
                            break;
                        }
                    case 4:
                        {
                            counter = 0;
                            state = table[120] - 196;
                            break;
                        }
                    case 5:
                        {
                            state = 7;
                            break;
                        }
                    case 6:
                        {
                            result = false;
                            state = 3;
                            break;
                        }
                    case 7:
                    case 10:
                        {
                            switch ((key2 ^ key1) - 33 ^ counter)
                            {
                                case 0:
                                    state = 9;
                                    break;
                                default:
                                    state = chars[109] - 51695;
                                    break;
                            }
                            break;
                        }
                    default:
                        {
                            state = chars[158] - 17652;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Writes count bytes of buffer, starting at offset, to the stream when state 9 sees key1 ^
        /// key2 minus 64 equal to the counter; e.g. key1 = 96 and key2 = ' ' (32) gives 64. A
        /// mismatch continues through a char-table state. The write path 6 → 3 → 0 ends in a
        /// return.
        /// </summary>
        internal static void WriteToStream<T0>(T0 stream, byte[] buffer, int offset, int count, int key1, char key2)
            where T0 : System.IO.Stream
        {
            char[] chars = Custom.GarraTo.ComSerial.CharTable;

            byte[] table = ConnectionSettings.lookupTable;

            int state = 8;

            int counter = 0;

            int step = 0;

            int total = 0;

            while (true)
            {
                switch (state)
                {
                    case 0:
                        {
                            total = 168;
                            // step is 166 whenever state 0 runs here, so total - step * 5 = 168 -
                            // 830 = -662 and 840 > -662 holds; state 0 always returns through
                            // state 5.
                            state = 840 > (total - step * 5)
                                ? 5
                                : 7;
                            break;
                        }
                    case 1:
                        {
                            state = 4;
                            break;
                        }
                    case 2:
                    case 6:
                        {
                            // Stream.Write throws when offset or count fall outside buffer, or
                            // when buffer is null.
                            stream.Write(buffer, offset, count);
                            goto case 3;
                        }
                    case 3:
                    case 4:
                        {
                            counter++;
                            step = 166;
                            goto case 0;
                        }
                    case 5:
                        {
                            return;
                        }
                    case 7:
                        {
                            // A table byte plus one decides the next state.
                            state = table[484] + 1;
                            break;
                        }
                    case 9:
                        {
                            switch ((key1 ^ key2) - 64 ^ counter)
                            {
                                case 0:
                                    state = 6;
                                    break;
                                default:
                                    state = chars[212] - 46668;
                                    break;
                            }
                            break;
                        }
                    default:
                        {
                            counter = 0;
                            state = 9;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Writes count bytes of buffer, starting at offset, to the serial port when state 0 sees
        /// key1 ^ key2 minus 14 equal to the counter; e.g. 'A' (65) and 'O' (79) gives 14. After
        /// the write, states 1 and 2 lead to a return.
        /// </summary>
        internal static void WriteToPort<T0>(T0 port, byte[] buffer, int offset, int count, char key1, char key2)
            where T0 : System.IO.Ports.SerialPort
        {
            char[] chars = Custom.GarraTo.ComSerial.CharTable;

            byte[] table = ConnectionSettings.lookupTable;

            int state = 8;

            int counter = 0;

            int total = 0;

            int step = 0;

            while (true)
            {
                switch (state)
                {
                    case 0:
                        {
                            switch ((key1 ^ key2) - 14 ^ counter)
                            {
                                case 0:
                                    state = 6;
                                    break;
                                default:
                                    state = chars[170] - 18398;
                                    break;
                            }
                            break;
                        }
                    case 1:
                    case 5:
                        {
                            counter++;
                            total = 3108;
                            goto case 2;
                        }
                    case 2:
                        {
                            step = 528;
                            // With total 3108 and step 528 this is 777 < 777 - 528 = 249, which is
                            // false, so state 2 always returns through state 4.
                            state = 777 < (total / 4 - step)
                                ? table[178] - 130
                                : 4;
                            break;
                        }
                    case 3:
                        {
                            state = 1;
                            break;
                        }
                    case 4:
                    case 7:
                        {
                            return;
                        }
                    case 6:
                        {
                            // SerialPort.Write throws InvalidOperationException if the port is not
                            // open.
                            port.Write(buffer, offset, count);
                            goto case 1;
                        }
                    default:
                        {
                            counter = 0;
                            state = 0;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Once state 3 is reached, the method returns pointer != other if key1 ^ key2 minus 119
        /// equals the counter, and false otherwise; e.g. key1 = 112 and key2 = 7 gives 119. Both
        /// branches pass through state 11 and return via state 9.
        /// </summary>
        internal static bool PointersDiffer(System.IntPtr pointer, nint other, short key1, short key2)
        {
            char[] chars = Custom.GarraTo.ComSerial.CharTable;

            byte[] table = ConnectionSettings.lookupTable;

            bool result = false;

            int state = 5;

            int counter = 0;

            while (true)
            {
                switch (state)
                {
                    case 0:
                        {
                            // A table byte minus 121 decides the next state.
                            state = table[0] - 121;
                            break;
                        }
                    case 3:
                        {
                            switch ((key1 ^ key2) - 119 ^ counter)
                            {
                                case 0:
                                    state = 7;
                                    break;
                                default:
                                    state = 8;
                                    break;
                            }
                            break;
                        }
                    case 4:
                    case 6:
                    case 11:
                        {
                            counter++;
                            // key1 * key1 + key1 is even for every short, so this always goes to
                            // the return in state 9.
                            state = ((key1 * key1 + key1) % 2 == 0)
                                ? 9
                                : 10;
                            break;
                        }
                    case 5:
                        {
                            counter = 0;
                            // Starting at 5 resets the counter before a char-table state picks the
                            // next step.
                            state = chars[152] - 19983;
                            break;
                        }
                    case 7:
                        {
                            // nint and System.IntPtr are the same runtime type, so this is a plain
                            // value comparison.
                            result = pointer != other;
                            state = 11;
                            break;
                        }
                    case 8:
                        {
                            result = false;
                            state = 11;
                            break;
                        }
                    case 9:
                        {
                            return result;
                        }
                    case 10:
                        {
                            // Uses the same transition as state 5 but keeps the current counter
                            // instead of resetting it.
                            state = chars[152] - 19983;
                            break;
                        }
                    default:
                        {
                            state = 5;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Groups a Custom.GarraTo.ComUSB reference with two chars; the fields are written
        /// directly, and nothing in this class reads or sets them.
        /// </summary>
        internal sealed class DeviceHolder
        {
            internal Custom.GarraTo.ComUSB UsbDevice;

            internal char AckChar;

            internal char NackChar;

            /// <summary>
            /// Empty constructor, so the fields keep their defaults (null, '\0', '\0') until code
            /// in this assembly assigns them.
            /// </summary>
            internal DeviceHolder()
            {
            }
        }
    }
}
