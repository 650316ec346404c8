#!/usr/bin/env python3
"""Stand-in for the game (World of Tanks), which can't run here: each call writes one battle
replay into <folder>/replays, in the file format that OnslaughtReplayReader reads, and prints
its path.

  python3 stubs/wot_game.py --folder ~/wot --rating 3600 --delta 50
"""
import argparse
import datetime
import json
import os
import struct

SIGNATURE = bytes([0x12, 0x32, 0x34, 0x11])


def divisions():
    """Iron to Gold with five divisions of 200 points each, then Champion and Legend."""
    result = [{"id": rank * 5 + index + 1, "rank": rank + 1, "index": index,
               "range": [(rank * 5 + index) * 200, (rank * 5 + index) * 200 + 199]}
              for rank in range(4) for index in range(5)]
    result.append({"id": 21, "rank": 5, "index": 0, "range": [4000, 9999]})
    result.append({"id": 22, "rank": 6, "index": 0, "range": [10000, 2147483647]})
    return result


def main():
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument("--folder", default=".", help="the game's folder (default: .)")
    parser.add_argument("--rating", type=int, default=1000, help="rating before the battle")
    parser.add_argument("--delta", type=int, default=25, help="rating change of the battle")
    parser.add_argument("--map", default="Mines")
    parser.add_argument("--vehicle", default="germany-G56_E-100")
    parser.add_argument("--time", help="battle start, yyyyMMdd_HHmm (default: one minute from now)")
    parser.add_argument("--other-mode", action="store_true", help="a battle of another mode")
    parser.add_argument("--no-results", action="store_true", help="results not written yet")
    args = parser.parse_args()

    ranks = divisions()
    held = next(d for d in ranks if d["range"][0] <= args.rating <= d["range"][1])
    engine = {
        "gameplayID": "ctf" if args.other_mode else "comp7",
        "playerVehicle": args.vehicle,
        "mapDisplayName": args.map,
        "serverSettings": {"comp7_ranks_config": {"divisions": ranks}},
    }
    results = [{
        "personal": {"avatar": {
            "comp7Rating": args.rating,
            "comp7RatingDelta": args.delta,
            "comp7QualActive": False,
            "comp7Rank": [held["rank"], held["index"]],
        }},
        "common": {}, "players": {}, "vehicles": {},
    }]
    blocks = [engine] if args.no_results else [engine, results]

    started = args.time or (datetime.datetime.now() + datetime.timedelta(minutes=1)).strftime("%Y%m%d_%H%M")
    replays = os.path.join(args.folder, "replays")
    os.makedirs(replays, exist_ok=True)
    stem = f"{started}_Onslaught_{args.vehicle}_{args.map.replace(' ', '_')}"
    path, count = os.path.join(replays, stem + ".wotreplay"), 1
    while os.path.exists(path):
        count += 1
        path = os.path.join(replays, f"{stem}_{count}.wotreplay")

    with open(path, "wb") as f:
        f.write(SIGNATURE + struct.pack("<i", len(blocks)))
        for block in blocks:
            data = json.dumps(block).encode("utf-8")
            f.write(struct.pack("<i", len(data)) + data)
    print(path)


if __name__ == "__main__":
    main()
