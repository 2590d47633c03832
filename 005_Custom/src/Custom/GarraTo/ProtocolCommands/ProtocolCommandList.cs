/*
 * Supplies the protocol settings (response length, a response-on-timeout flag and a timeout) for a
 * command, matched on the first four characters of the command text, ignoring case. The static
 * constructor fills a built-in table and, if a settings file exists under the current directory,
 * parses its lines through Transpond into a second table. GetPotocolCommand searches the file
 * table first and falls back to the built-in table, so a file line overrides a built-in entry with
 * the same four letters while unlisted commands keep their built-in settings. Both tables are set
 * once in the static constructor and only read afterwards.
 */
namespace Custom.GarraTo.ProtocolCommands {
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Text.RegularExpressions;
    using Custom.GarraTo.Log;

    public static class ProtocolCommandList {
        /// <summary>
        /// Entries parsed from the settings file; stays null when the file is absent or yields no
        /// usable line, which GetPotocolCommand treats as having nothing to override.
        /// </summary>
        private static ProtocolCommand[] LoadedCommands;
        /// <summary>
        /// Built-in table, always filled by the static constructor and searched after
        /// LoadedCommands.
        /// </summary>
        private static ProtocolCommand[] Commands;

        /// <summary>
        /// Runs once, before the first use of the class, so both tables are ready by the time
        /// GetPotocolCommand is called.
        /// </summary>
        static ProtocolCommandList() {
            // Each entry passes a decoded command string, an integer, a flag and a second integer
            // to the ProtocolCommand constructor; most use 7 for the last value and a few use 20,
            // 60 or 300. Lookups return the first entry whose four leading letters match, so order
            // matters if two entries share a prefix.
            Commands = new[]
                       {
                           new ProtocolCommand(ProtocolCommand.DecodeString(30, 1439400657, 7), 10, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(0, 1439400680, 1), 36, true, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(7, 1439400678, 6), 61, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(3, 1439400691, 8), 88, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(4, 1439400691, 1), 32, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(27, 1439400688, 5), 32, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(26, 1439400589, 1), 14, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(9, 1439400591, 8), 10, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(30, 1439400598, 8), 2, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(19, 1439400601, 8), 11, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(15, 1439400619, 3), 2, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(19, 1439400613, 6), 1, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(28, 1439400639, 5), 32, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(9, 1439400632, 5), 40, true, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(26, 1439400624, 4), 8, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(22, 1439400524, 3), 9, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(8, 1439400980, 1), 5, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(8, 1439400518, 0), 6, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(30, 1439400542, 7), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(17, 1439400531, 3), 1, false, 20),
                           new ProtocolCommand(ProtocolCommand.DecodeString(30, 1439400547, 8), 0, false, 20),
                           new ProtocolCommand(ProtocolCommand.DecodeString(12, 1439400551, 5), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(21, 1439400549, 0), 0, false, 60),
                           new ProtocolCommand(ProtocolCommand.DecodeString(30, 1439400564, 8), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(9, 1439400562, 5), 0, false, 20),
                           new ProtocolCommand(ProtocolCommand.DecodeString(27, 1439400457, 7), 0, false, 300),
                           new ProtocolCommand(ProtocolCommand.DecodeString(19, 1439400452, 5), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(13, 1439400473, 1), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(17, 1439400465, 2), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(27, 1439400489, 3), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(20, 1439400488, 5), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(12, 1439400480, 4), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(29, 1439400504, 7), 10, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(29, 1439400496, 6), 10, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(22, 1439400911, 6), 10, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(1, 1439400899, 3), 10, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(12, 1439400926, 5), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(15, 1439400919, 5), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(10, 1439400914, 7), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(30, 1439400936, 4), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(23, 1439400935, 0), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(7, 1439400955, 5), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(14, 1439400945, 0), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(18, 1439400841, 1), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(22, 1439400835, 0), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(10, 1439400858, 0), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(16, 1439400856, 5), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(11, 1439400860, 8), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(7, 1439400876, 3), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(5, 1439400867, 5), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(30, 1439400881, 8), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(29, 1439400881, 1), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(24, 1439400780, 7), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(6, 1439400768, 2), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(22, 1439400781, 8), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(29, 1439400792, 4), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(13, 1439400791, 0), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(27, 1439400809, 7), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(10, 1439400809, 8), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(10, 1439400827, 3), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(2, 1439400820, 7), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(0, 1439400717, 7), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(3, 1439400715, 6), 0, false, 20),
                           new ProtocolCommand(ProtocolCommand.DecodeString(2, 1439400704, 4), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(8, 1439400732, 3), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(20, 1439400726, 0), 16, false, 300),
                           new ProtocolCommand(ProtocolCommand.DecodeString(10, 1439400751, 6), 16, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(1, 1439400744, 8), 1, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(23, 1439400767, 4), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(8, 1439400753, 3), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(28, 1439400756, 1), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(12, 1439403209, 5), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(3, 1439403206, 1), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(4, 1439403228, 2), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(3, 1439403220, 5), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(2, 1439403243, 3), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(8, 1439403236, 7), 5, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(28, 1439403257, 3), 2, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(6, 1439403260, 1), 2, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(24, 1439403254, 2), 12, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(6, 1439403149, 2), 123, true, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(22, 1439403137, 7), 3, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(29, 1439403164, 5), 12, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(22, 1439403153, 1), 2, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(26, 1439403183, 4), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(8, 1439403169, 3), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(2, 1439403181, 8), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(29, 1439403197, 1), 32, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(14, 1439403187, 4), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(17, 1439403081, 7), 36, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(10, 1439403078, 7), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(10, 1439403099, 3), 32, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(31, 1439403099, 8), 85, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(14, 1439403116, 6), 102, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(2, 1439403109, 8), 29, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(9, 1439403116, 8), 29, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(19, 1439403131, 4), 1, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(31, 1439403134, 8), 20, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(28, 1439403017, 0), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(7, 1439403014, 6), 0, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(19, 1439403027, 8), 14, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(26, 1439403028, 6), 14, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(2, 1439403027, 6), 14, false, 7),
                           new ProtocolCommand(ProtocolCommand.DecodeString(25, 1439403053, 1), 1, false, 7)
                       };

            // The path is built from a decoded format string, Environment.CurrentDirectory and a
            // decoded name, so it depends on the process working directory rather than on where
            // the executable lives.
            string fileName = string.Format(ProtocolCommand.DecodeString(14, 1439403046, 1), Environment.CurrentDirectory, ProtocolCommand.DecodeString(20, 1439403070, 3));
            // With no file, LoadedCommands keeps its null default and only the built-in table is
            // used.
            if (File.Exists(fileName)) {
                string[] lines = File.ReadAllLines(fileName);
                List<ProtocolCommand> commands = new List<ProtocolCommand>();
                for (int i = 0; i < lines.Length; i++) {
                    // Transpond returns null for lines it skips (empty, starting with the skip
                    // prefix, or shorter than four characters), so only parsed lines reach the
                    // list.
                    ProtocolCommand command = Transpond(lines[i]);
                    if (command != null) {
                        commands.Add(command);
                    }
                }

                // An empty result leaves LoadedCommands null rather than a zero-length array;
                // GetPotocolCommand checks for both anyway.
                if (commands.Count > 0) {
                    LoadedCommands = commands.ToArray();
                }
            }
        }

        /// <summary>
        /// Parses one settings line laid out as a four-character command followed by optional
        /// response length, response-on-timeout flag and timeout, separated by spaces or tabs. Each
        /// field is taken only if its regular expression matches; a field that is missing or
        /// rejected leaves that property at whatever value the parameterless constructor gives it.
        /// </summary>
        private static ProtocolCommand Transpond(string cmd) {
            string packet = cmd;
            ProtocolCommand command = null;

            // Empty lines produce no command, which lets blank lines sit in the file.
            if (string.IsNullOrEmpty(packet))
                return command;
            // Lines that start with the decoded prefix are skipped entirely and add nothing to the
            // table.
            if (packet.StartsWith(ProtocolCommand.DecodeString(22, 1439403469, 2)))
                return command;
            // The command field is a fixed four characters, so anything shorter cannot hold one.
            if (packet.Length < 4)
                return command;

            // From here on a command object is always returned, even if none of the fields below
            // pass their patterns.
            command = new ProtocolCommand();
            // Only the first four characters are checked; a line whose first four characters fail
            // the pattern still yields an entry, just without Command set here.
            if (new Regex(ProtocolCommand.DecodeString(30, 1439400009, 8)).IsMatch(packet.Substring(0, 4))) {
                command.Command = packet.Substring(0, 4);
            }
            // The four command characters are dropped whether or not they matched, so the
            // remaining fields are always read from the fifth character on.
            packet = packet.Substring(4);
            // Trimming spaces and tabs leaves the next field at index 0, which the token cut below
            // relies on.
            packet = packet.Trim(new[] { ' ', '\t' });

            // The fields are read strictly in order: length, then flag, then timeout. A token
            // rejected here is not consumed, so the flag step below tests that same token.
            if (!string.IsNullOrEmpty(packet)) {
                // The token runs from the start up to the first space or tab.
                if (new Regex(ProtocolCommand.DecodeString(15, 1439400006, 7)).IsMatch(packet.Substring(0, packet.IndexOfAny(new[] { ' ', '\t' }, 0)))) {
                    // Example, assuming each pattern accepts its token: for "ABCD 10 false 7" the
                    // remainder is "10 false 7", the token is "10" and ResponseLength becomes 10.
                    command.ResponseLength = Convert.ToInt32(packet.Substring(0, packet.IndexOfAny(new[] { ' ', '\t' }, 0)));
                    // Cutting at the separator and trimming leaves "false 7" in the example, ready
                    // for the flag step.
                    packet = packet.Substring(packet.IndexOfAny(new[] { ' ', '\t' }, 0));
                    packet = packet.Trim(new[] { ' ', '\t' });
                }
            }

            // Like the length step, this cuts the token at the first space or tab and consumes it
            // only when it matches.
            if (!string.IsNullOrEmpty(packet)) {
                if (new Regex(ProtocolCommand.DecodeString(20, 1439403463, 7)).IsMatch(packet.Substring(0, packet.IndexOfAny(new[] { ' ', '\t' }, 0)))) {
                    // Convert.ToBoolean accepts "true" or "false" in any letter case; in the
                    // example the flag becomes false and "7" is left.
                    command.ResponseOnTimeout = Convert.ToBoolean(packet.Substring(0, packet.IndexOfAny(new[] { ' ', '\t' }, 0)));
                    packet = packet.Substring(packet.IndexOfAny(new[] { ' ', '\t' }, 0));
                    packet = packet.Trim(new[] { ' ', '\t' });
                }
            }

            // The timeout is the last field, so the whole remainder is tested rather than a token
            // cut from it.
            if (!string.IsNullOrEmpty(packet)) {
                if (new Regex(ProtocolCommand.DecodeString(23, 1439400000, 1)).IsMatch(packet)) {
                    // In the example "7" gives Timeout 7; text the pattern rejects leaves Timeout
                    // unchanged.
                    command.Timeout = Convert.ToInt32(packet);
                }
            }

            // Returns the partly or fully filled command; the constructor adds it to the list
            // whatever fields were set.
            return command;
        }

        /// <summary>
        /// Looks up settings by the first four characters of cmdText in upper case, so cmdText
        /// needs at least four characters for Substring(0, 4). The returned entry is the shared
        /// table instance, not a copy made here.
        /// </summary>
        public static ProtocolCommand GetPotocolCommand(string cmdText) {
            // Logs every request before the lookup, so the log shows commands even when none is
            // found.
            AppLog.LogMessageOnFile(string.Format(ProtocolCommand.DecodeString(12, 1439403476, 6), cmdText));

            // File entries are searched first, which is what lets a settings file override the
            // built-in table.
            if (LoadedCommands != null) {
                if (LoadedCommands.Length > 0) {
                    for (int i = 0; i < LoadedCommands.Length; i++) {
                        ProtocolCommand entry = LoadedCommands[i];

                        // Case is ignored by upper-casing both sides: a stored "abcd" matches a
                        // request starting "ABCD".
                        if (entry.Command.Substring(0, 4).ToUpper().Equals(cmdText.Substring(0, 4).ToUpper())) {
                            AppLog.LogMessageOnFile(string.Format(ProtocolCommand.DecodeString(1, 1439403516, 7),
                                                                  entry.Command, entry.ResponseLength,
                                                                  entry.ResponseOnTimeout,
                                                                  entry.Timeout));
                            // The first match wins; a later file line with the same four letters
                            // is never reached.
                            return entry;
                        }
                    }
                }
            }

            // Reached when no file entries exist or none matched, so unlisted commands keep their
            // built-in settings.
            for (int i = 0; i < Commands.Length; i++) {
                ProtocolCommand entry = Commands[i];

                // Same four-character, case-ignoring comparison as the file search, applied to the
                // built-in table.
                if (entry.Command.Substring(0, 4).ToUpper().Equals(cmdText.Substring(0, 4).ToUpper())) {
                    AppLog.LogMessageOnFile(string.Format(ProtocolCommand.DecodeString(10, 1439403336, 7),
                                                          entry.Command, entry.ResponseLength,
                                                          entry.ResponseOnTimeout,
                                                          entry.Timeout));
                    // The log line above uses its own decoded format, so the log shows which table
                    // supplied the entry.
                    return entry;
                }
            }

            // No table held the command; callers receive null and must handle it.
            AppLog.LogMessageOnFile(ProtocolCommand.DecodeString(5, 1439403283, 0));
            return null;
        }
    }
}
