// Stand-in for the tech gateway's media tasks (speech recognition, speech synthesis, vocal /
// accompaniment separation) that 002 Zenvitor.CommUtilities.Services.Media calls. The audio
// work is plain signal processing done with the ffmpeg program: recognition finds the spans of
// sound (its text is a marker, not a transcript), synthesis writes a tone burst per word,
// separation splits a stereo track into its centre (vocals) and side (accompaniment) channels.
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Collections.Generic;

namespace CloudApiServer
{
    public class MediaRoutes : ICloudRoutes
    {
        internal static readonly string[] Voices = { "xiaoyun", "xiaogang", "ruilin", "siqi", "sijia", "donna", "annie" };
        private static readonly string[] Formats = { "mp3", "wav" };

        public void Register(CloudApiServer server)
        {
            server.Map("POST", "/tasks/audio/recognition", request =>
            {
                var form = request.Form();
                if (!form.TryGetValue("file", out var file) || file.Item2.Length == 0)
                    return CloudReply.Fail(400, "file is required");
                var id = server.StartTask(() => new { result = Recognize(Decode(file.Item2, 1, 16000)) });
                return CloudReply.Data(new { task_id = id });
            });
            server.Map("POST", "/tasks/audio/speech", request =>
            {
                var args = request.Json;
                string text = (string)args["text"], voice = (string)args["voice"], format = (string)args["format"];
                var rate = (int?)args["sample_rate"] ?? 16000;
                if (string.IsNullOrWhiteSpace(text) || !Voices.Contains(voice) || !Formats.Contains(format) || rate < 8000 || rate > 48000)
                    return CloudReply.Fail(400, "invalid text, voice, format or sample_rate");
                var name = ((string)args["filename"] ?? "speech") + "." + format;
                var volume = (int?)args["volume"] ?? 50;
                var id = server.StartTask(() => new { file = server.Store(Encode(Synthesize(text, rate, volume), 1, rate, format), name), filename = name });
                return CloudReply.Data(new { task_id = id });
            });
            server.Map("POST", "/tasks/media/spleeter", request =>
            {
                var form = request.Form();
                if (!form.TryGetValue("file", out var file) || file.Item2.Length == 0)
                    return CloudReply.Fail(400, "file is required");
                var format = form.TryGetValue("format", out var f) ? System.Text.Encoding.UTF8.GetString(f.Item2) : "mp3";
                if (!Formats.Contains(format))
                    return CloudReply.Fail(400, "invalid format");
                var name = Path.GetFileNameWithoutExtension(file.Item1 ?? "audio");
                var id = server.StartTask(() =>
                {
                    var stereo = Decode(file.Item2, 2, 44100);
                    var vocals = new short[stereo.Length / 2];
                    var accompaniment = new short[stereo.Length / 2];
                    for (var i = 0; i < vocals.Length; i++)
                    {
                        vocals[i] = (short)((stereo[2 * i] + stereo[2 * i + 1]) / 2);
                        accompaniment[i] = (short)((stereo[2 * i] - stereo[2 * i + 1]) / 2);
                    }
                    return new
                    {
                        files = new[] { Tuple.Create("vocals", vocals), Tuple.Create("accompaniment", accompaniment) }.Select(track =>
                        {
                            var fileName = name + "_" + track.Item1 + "." + format;
                            return new { file = server.Store(Encode(track.Item2, 1, 44100, format), fileName), filename = fileName };
                        }).ToList(),
                    };
                });
                return CloudReply.Data(new { task_id = id });
            });
            server.Map("GET", "/tasks/audio/(?<kind>recognition|speech)/(?<id>[^/]+)", server.TaskStatus);
            server.Map("GET", "/tasks/media/spleeter/(?<id>[^/]+)", server.TaskStatus);
        }

        /// <summary>Segments where the 16 kHz mono signal is loud, split at pauses of 300 ms or more.</summary>
        internal static List<object> Recognize(short[] samples)
        {
            const int frame = 160; // 10 ms
            var segments = new List<object>();
            int start = -1, lastLoud = -1;
            for (var i = 0; i * frame < samples.Length; i++)
            {
                var loud = false;
                for (var j = i * frame; j < Math.Min(samples.Length, (i + 1) * frame); j++)
                    loud |= Math.Abs((int)samples[j]) > 1000;
                if (loud && start < 0)
                    start = i;
                if (loud)
                    lastLoud = i;
                if (start >= 0 && (i - lastLoud >= 30 || (i + 1) * frame >= samples.Length))
                {
                    segments.Add(new { start = start * 10, end = (lastLoud + 1) * 10, text = "[speech " + (segments.Count + 1) + "]" });
                    start = -1;
                }
            }
            if (segments.Count == 0)
                throw new TaskFailedException(-2, "no speech");
            return segments;
        }

        /// <summary>A 440 Hz burst of 80 ms a letter for each word, with 400 ms between words.</summary>
        internal static short[] Synthesize(string text, int rate, int volume)
        {
            var samples = new List<short>();
            foreach (var word in text.Split(new[] { ' ', '\n', '\t' }, StringSplitOptions.RemoveEmptyEntries))
            {
                for (var i = 0; i < rate * 8 * word.Length / 100; i++)
                    samples.Add((short)(Math.Sin(2 * Math.PI * 440 * i / rate) * 300 * Math.Max(volume, 5)));
                samples.AddRange(new short[rate * 4 / 10]);
            }
            return samples.ToArray();
        }

        internal static short[] Decode(byte[] input, int channels, int rate)
        {
            var raw = Ffmpeg(input, "", $"-f s16le -acodec pcm_s16le -ac {channels} -ar {rate}", "raw");
            var samples = new short[raw.Length / 2];
            Buffer.BlockCopy(raw, 0, samples, 0, samples.Length * 2);
            return samples;
        }

        internal static byte[] Encode(short[] samples, int channels, int rate, string format)
        {
            var raw = new byte[samples.Length * 2];
            Buffer.BlockCopy(samples, 0, raw, 0, raw.Length);
            return Ffmpeg(raw, $"-f s16le -ac {channels} -ar {rate}", "", format);
        }

        private static byte[] Ffmpeg(byte[] input, string inputOptions, string outputOptions, string outputExtension)
        {
            var folder = Path.Combine(Path.GetTempPath(), "CloudApiServer", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            try
            {
                string source = Path.Combine(folder, "in"), target = Path.Combine(folder, "out." + outputExtension);
                File.WriteAllBytes(source, input);
                var start = new ProcessStartInfo("ffmpeg", $"-nostdin -loglevel error {inputOptions} -i \"{source}\" {outputOptions} -y \"{target}\"")
                {
                    UseShellExecute = false,
                    RedirectStandardError = true,
                };
                using (var process = Process.Start(start))
                {
                    var error = process.StandardError.ReadToEnd();
                    process.WaitForExit();
                    if (process.ExitCode != 0)
                        throw new Exception("not audio: " + error.Trim());
                }
                return File.ReadAllBytes(target);
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }
    }
}
