' An 18F4550 with an LED on RD0
[robot]
name = Led
texture = example.png
width = 60
height = 80
defaultmcu = main

[mcu = 18F4550]
name = main
program = ../Data/led16.hex

[device = led]
name = led
x = 30
y = 15

[wire]
connect = main, portd.0
connect = led, anode
