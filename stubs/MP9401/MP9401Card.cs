// Stand-in for the MP9401 A/D card and its driver, which this machine does not have. The program's
// MP9401 class talks to it as to the card's driver. Which interface positions hold a card and what
// the cards measure come from a signal file that the user writes, named in MP9401_SIGNAL:
//   ; time in minutes, channel 1 volts, channel 2 volts
//   0.00  0.010  0.000
//   0.50  0.900  0.100
// Without MP9401_SIGNAL no card is present. MP9401_POSITIONS lists the positions that hold a
// card (default "0"); MP9401_START_DELAY the seconds until the start signal (DI low) after the
// program begins to wait for it (default 1). After the start signal the card returns the file's
// voltages at the time elapsed since then, interpolated, at about 50 readings a second.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;

namespace MP9401Card
{
    public static class CardDriver
    {
        private class Card
        {
            public DateTime? waitingSince;
            public DateTime triggered = DateTime.Now;
        }

        private static readonly Dictionary<int, Card> open = new Dictionary<int, Card>();
        private static float[][] signal;

        private static int[] Positions()
        {
            if (string.IsNullOrEmpty(Environment.GetEnvironmentVariable("MP9401_SIGNAL"))) return new int[0];
            string list = Environment.GetEnvironmentVariable("MP9401_POSITIONS");
            if (string.IsNullOrEmpty(list)) list = "0";
            return list.Split(',').Select(s => int.Parse(s.Trim())).ToArray();
        }

        private static float[][] Signal()
        {
            if (signal != null) return signal;
            var rows = new List<float[]>();
            foreach (string line in File.ReadAllLines(Environment.GetEnvironmentVariable("MP9401_SIGNAL")))
            {
                string[] f = line.Split(new[] { ' ', '\t', ',' }, StringSplitOptions.RemoveEmptyEntries);
                if (f.Length < 3 || f[0].StartsWith(";")) continue;
                rows.Add(f.Take(3).Select(v => float.Parse(v, CultureInfo.InvariantCulture)).ToArray());
            }
            return signal = rows.OrderBy(r => r[0]).ToArray();
        }

        public static bool Present(int position) => Positions().Contains(position);

        /// <summary>Opens the card at the position: its handle, or -1 when there is none.</summary>
        public static int Open(int position)
        {
            if (!Present(position)) return -1;
            lock (open) open[position] = new Card();
            return position;
        }

        public static void Close(int handle) { lock (open) open.Remove(handle); }

        /// <summary>The digital input: 0 once the start signal has come, 1 while waiting for it.</summary>
        public static int ReadDI(int handle, int channel)
        {
            Card card;
            lock (open) if (!open.TryGetValue(handle, out card)) return 1;
            double delay = double.Parse(Environment.GetEnvironmentVariable("MP9401_START_DELAY") ?? "1", CultureInfo.InvariantCulture);
            if (card.waitingSince == null) card.waitingSince = DateTime.Now;
            if ((DateTime.Now - card.waitingSince.Value).TotalSeconds < delay) return 1;
            card.waitingSince = null;
            card.triggered = DateTime.Now;
            return 0;
        }

        /// <summary>Both channels' voltages now, from the signal file at the time since the start signal.</summary>
        public static bool ReadAD(int handle, out float ch1, out float ch2)
        {
            ch1 = ch2 = 0;
            Card card;
            lock (open) if (!open.TryGetValue(handle, out card)) return false;
            Thread.Sleep(20);
            float[][] rows = Signal();
            if (rows.Length == 0) return false;
            float t = (float)(DateTime.Now - card.triggered).TotalMinutes;
            int i = 0;
            while (i < rows.Length - 1 && rows[i + 1][0] <= t) i++;
            if (i == rows.Length - 1 || t <= rows[0][0])
            {
                float[] edge = t <= rows[0][0] ? rows[0] : rows[i];
                ch1 = edge[1]; ch2 = edge[2];
                return true;
            }
            float f = (t - rows[i][0]) / (rows[i + 1][0] - rows[i][0]);
            ch1 = rows[i][1] + f * (rows[i + 1][1] - rows[i][1]);
            ch2 = rows[i][2] + f * (rows[i + 1][2] - rows[i][2]);
            return true;
        }
    }
}
