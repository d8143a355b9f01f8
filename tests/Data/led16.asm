; Lights the LED on RD0.
        list    p=18f4550
        #include <p18f4550.inc>
        org     0
        bcf     TRISD, 0, A
        bsf     PORTD, 0, A
        goto    $
        end
