/*
 * Keeps a registry of PlayerServer instances keyed by integer id and routes preview, playback and
 * image requests to them. Preview calls pass through a throttler and become PlayContext objects
 * via SetTask, which hands them to the server's SetToPlayTask. Servers are created only by
 * GetInstance with create set. Initialize creates server 1, the only id whose server is built with
 * audio enabled. The other lookup methods do nothing when the id has no server.
 */
namespace Zenvitor.Media.Editing
{
    using System.Collections.Concurrent;
    using System.Runtime.CompilerServices;

    using Zenvitor.Media.Editing.Extension;
    using Zenvitor.Media.Editing.Model;
    using System;

    /// <summary>
    /// Note:This class is for ATC Framework.
    /// 1.The user does not see the player.
    /// 2.The Preview function of the description file is achieved through this class.
    /// </summary>
    public static class PlayerService
    {
        /// <summary>
        /// Shared by every Preview call on every server and built with a 600 ms window.
        /// </summary>
        private static Throttler throttler;

        /// <summary>
        /// Server must be a single instance and usually have the same id.
        /// </summary>
        public static ConcurrentDictionary<int, PlayerServer> Servers { get; } = new ConcurrentDictionary<int, PlayerServer>();

        public static Action<PlayerServer> PlayerServerChange = (PlayerServer c) => { };

        static PlayerService()
        {
            throttler = new Throttler(TimeSpan.FromMilliseconds(600));
        }

        public static void Preview(this DescriptionVideo descriptionFile, bool play = false, long initSecond = 0, int serverId = 1)
        {
            // Wraps the description in a VideoItem and forwards it; the long start second widens
            // to double.
            Preview(new VideoItem(descriptionFile), play, initSecond, serverId);
        }

        public static void Preview(this TrackItem trackItem, bool play = false, double initSecond = 0, int serverId = 1)
        {
            // The task is built inside the throttled action, so the track is read when the action
            // runs, not when Preview is called.
            throttler.Throttle(() =>
            {
                var toPreviewTask = trackItem?.ToSourcePreviewTask();
                if (toPreviewTask != null)
                {
                    // offsetBottomSlider is passed as NaN, and the track's thumbnail, if any,
                    // becomes the cover.
                    SetTask(serverId, toPreviewTask, play, initPos: initSecond, offsetBottomSlider: double.NaN, cover: trackItem?.DescriptionBase?.Thumbnail);
                }
            });
        }

        public static void SetTask(int id, ConvertTask toPlayTask, bool forcePlay = false, bool? useOutSizeAndParams = null, double initPos = 0, double offsetBottomSlider = 0, object cover = null)
        {
            PlayerServer player;
            if (Servers.ContainsKey(id) && Servers.TryGetValue(id, out player))
            {
                if (player != null)
                {
                    // forcePlay is negated before it reaches PlayContext, and initPos is narrowed
                    // to float.
                    player.SetToPlayTask(new PlayContext(toPlayTask.in_file, toPlayTask.VideoCount, useOutSizeAndParams, !forcePlay, (float)initPos, offsetBottomSlider), cover);
                }
            }
        }

        public static void Refresh(int id = 1)
        {
            PlayerServer player;
            if (Servers.ContainsKey(id) && Servers.TryGetValue(id, out player))
            {
                if (player != null)
                {
                    // Replays the current task with no cover, so an audio-only task gets the
                    // shared audio image again.
                    player.SetToPlayTask(player.ToPlayTask);
                }
            }
        }

        public static void SetImage(int id, object image = null)
        {
            PlayerServer player;
            if (Servers.ContainsKey(id) && Servers.TryGetValue(id, out player))
            {
                if (player != null)
                {
                    player.SetImage(image);
                }
            }
        }

        public static void SetPlaying(int id, bool? playOrPauseOrStop = null)
        {
            PlayerServer player;
            if (Servers.ContainsKey(id) && Servers.TryGetValue(id, out player))
            {
                if (player != null)
                {
                    // null stops and closes the media, true resumes and false pauses.
                    if (playOrPauseOrStop == null)
                    {
                        player.StopPlay();
                    }
                    else
                    {
                        player.PlayOrPause(playOrPauseOrStop);
                    }
                }
            }
        }

        public static PlayerServer GetInstance(int id, bool create = false)
        {
            PlayerServer player;

            // Ids of 0 or below give null. With create, GetOrAdd returns the existing server or
            // builds one with audio only for id 1; without it, a missing id gives null.
            var instance = id <= 0 ? null : create ? Servers.GetOrAdd(id, (i) => new PlayerServer(i == 1)) : Servers.TryGetValue(id, out player) ? player : null;
            // PlayerServerChange fires on every create call, even when the server already existed.
            if (create)
            {
                PlayerServerChange?.Invoke(instance);
            }

            return instance;
        }

        public static void Reset(int id)
        {
            PlayerServer player;
            if (Servers.ContainsKey(id) && Servers.TryGetValue(id, out player))
            {
                if (player != null)
                {
                    player.ResetInfo();
                }
            }
        }

        /// <summary>
        /// Synchronized on a static method locks on the PlayerService type, so InitializeMediaLib
        /// and Initialize never run at the same time.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void InitializeMediaLib(string company, string name)
        {
            MediaLib.Initialize(company, name, false);
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void Initialize()
        {
            GetInstance(1, true);
        }
    }
}
